Imports System.Xml
Imports System.IO
Imports Zenletix.SpikemarkCore.Persistence.V3
Imports Zenletix.SpikemarkCore.Exceptions
Imports Zenletix.SpikemarkCore.Persistence.V5
Imports Zenletix.SpikemarkCore.Persistence.V2
Imports Microsoft.Win32
Imports Zenletix.SpikemarkCore.Persistence.V4
Imports ZENLETIX.Logging

Namespace Persistence
Public Class Disk
    'This is the file service class
    Public Delegate Sub FileOpenedEventHandler(ByVal sender As Object, filePath As String)
    Public Event FileOpened As FileOpenedEventHandler

    Public Delegate Sub FileFailedToOpenEventHandler(ByVal sender As Object, filePath As String)
    Public Event FileFailedToOpen As FileFailedToOpenEventHandler

    Private _Show As Show
    Public Property Show As Show
        Get
            Return Me._Show
        End Get
        Set(value As Show)
            Me._Show = value
        End Set
    End Property

    Public Enum SaveVersion
        Unknown = 0
        V1 = 1
        V2 = 2
        V3 = 3
    End Enum

    'ShowFile
    Private _fileName As String
    Public ReadOnly Property FileName() As String
        Get
            Return _fileName
        End Get
    End Property

    'Version V1 is a file version where comments started with "'" and the And function looked like "&"
    'Version V2 will be backwards compatible with V1 but will be XML and its actions shall be referred to as requests in the save
    Private _version As SaveVersion
    Public ReadOnly Property Version() As SaveVersion
        Get
            Return _version
        End Get
    End Property

    ''' <summary>
    ''' A backup is deleted only when more than this many already exist, and only one per save. With
    ''' 21 present, one goes and one is added, so the count stays at 21.
    ''' </summary>
    Private Const BACKUP_FILES_TO_SAVE As Integer = 20
    Private _shouldSaveMultipleBackups As Boolean = True
    Public Property ShouldSaveMultipleBackups() As Boolean
        Get
            Return _shouldSaveMultipleBackups
        End Get
        Set(ByVal value As Boolean)
            If _shouldSaveMultipleBackups <> value Then
                _shouldSaveMultipleBackups = value
                UpdateShouldSaveRegistry(_shouldSaveMultipleBackups)
            End If
        End Set
    End Property

    ''' <summary>
    ''' Opens the key under HKEY_CURRENT_USER for writing, creating it first if it is absent.
    ''' </summary>
    Public Shared Sub UpdateShouldSaveRegistry(val As Boolean)
        Dim key As RegistryKey = Registry.CurrentUser.OpenSubKey(Authorization.REGISTRY_PATH, True) ' open path
        If key Is Nothing Then ' if we did not find the path
            key = Registry.CurrentUser.CreateSubKey(Authorization.REGISTRY_PATH, True)
        End If
        ' SetValue stores a Boolean as the string "True" or "False", which CBool in
        ' LoadShouldSaveFromRegistry reads back.
        key.SetValue(Authorization.SHOULD_SAVE_MULTILPLE_BACKUPS, val) ' save it
        key.Close()
    End Sub

    Public Shared Function LoadShouldSaveFromRegistry() As Boolean
        Dim key As RegistryKey = Registry.CurrentUser.OpenSubKey(Authorization.REGISTRY_PATH, True)
        If key Is Nothing Then
            key = Registry.CurrentUser.CreateSubKey(Authorization.REGISTRY_PATH, True)
        End If

        Dim shouldSaveMultiple = key.GetValue(Authorization.SHOULD_SAVE_MULTILPLE_BACKUPS)

        key.Close()

        ' No stored value yet means multiple backups, matching the field's default.
        If shouldSaveMultiple Is Nothing Then
            Return True
        End If

        Return CBool(shouldSaveMultiple)
    End Function

    ''' <summary>
    ''' Reads and writes nothing, so the parameterless Save and Load can pass a list with one entry.
    ''' </summary>
    Public Class EmptySettings : Implements ISettings
        Public Sub Load(doc As XDocument) Implements ISettings.Load

        End Sub

        Public Sub Save(writer As XmlWriter) Implements ISettings.Save

        End Sub
    End Class

    Private _Loader As ILoader
    Public Property Loader As ILoader
        Get
            Return _Loader
        End Get
        Set(value As ILoader)
            _Loader = value
        End Set
    End Property

    Private _Saver As ISaver
    Public Property Saver As ISaver
        Get
            Return _Saver
        End Get
        Set(value As ISaver)
            _Saver = value
        End Set
    End Property

    Public Sub New(ByVal fileName As String)
        Me.New(fileName, Nothing)
    End Sub

    Public Sub New(ByVal fileName As String, ByVal s As Show)
        'Create a new show object with a filename
        Me._fileName = fileName
        ' Until a file is loaded the version is V3, so a Save before any Load gets the V3 loader
        ' and keeps the file name.
        Me._version = SaveVersion.V3 'New shows are saved as V3
        Me.Show = s
        ' Set through the field so reading the preference never writes it back to the registry.
        _shouldSaveMultipleBackups = LoadShouldSaveFromRegistry()
    End Sub

#Region "Saving"
    Public Sub Save()
        Dim toSave As New List(Of ISettings)
        toSave.Add(New EmptySettings)
        Save(toSave)
    End Sub

    Public Sub Save(settings As List(Of ISettings))

        ' The backup must be taken before CreateWriter runs, because XmlWriter.Create on a path
        ' creates or truncates the file at once.
        CheckForFile()

        Save(CreateWriter, settings)
    End Sub

    Public Sub Save(writer As XmlWriter, settings As List(Of ISettings))
        If Saver Is Nothing Then
            If Loader Is Nothing Then CreateLoaderSaver() Else Me.Saver = New V3.Version3Saver(Me.Show)
        End If

        Saver.Save(writer, settings)
    End Sub
#End Region

#Region "Loading"
    Public Function Load(ByVal settings As List(Of ISettings)) As Show
        'Pre-conditon application is connected to a show or has created a new show

        'Open document
        Dim xDoc = OpenFile()

        Return Load(xDoc, settings)

    End Function

    Public Function Load() As Show
        Dim toLoad As New List(Of ISettings)
        toLoad.Add(New EmptySettings)
        Return Load(toLoad)
    End Function

    ''' <summary>
    ''' A Loader already set, as LoadNewFromShow does, is used as is. Only when none is set is it
    ''' chosen from the document's version, which also creates the Saver.
    ''' </summary>
    Public Function Load(ByVal xDoc As Xml.Linq.XDocument, ByVal settings As List(Of ISettings)) As Show
        'Version 1 and version 2 files are similar. Version 2 files have a version attrib, are XML, and close files not with "'End show"
        'but rather "</show>"
        If Loader Is Nothing Then GetVersion(xDoc)

        'If the incoming Loader's IsSimulating is false but the current IsSimulating is true then set IsSimulating to true
        Loader.IsSimulating = False
        ' The loaded show keeps the simulation state of the show open now, and with no show
        ' simulation is off.
        If Not Show Is Nothing Then
            Loader.IsSimulating = Show.CueSelectionManager.IsSimulating
        End If

        'Load the file
        Dim OpenedShow = Loader.Load(xDoc, settings)
        ' For non-V3 files FileName already carries the suffix added in CreateLoaderSaver, so the
        ' older file is left as it was.
        OpenedShow.FileName = FileName
        ActivityLog.LogInfo(Me, String.Format("Opened show file: {0}", FileName))
        OpenedShow.RaiseShowLoadedFromFileEvent(_version)
        Return OpenedShow

    End Function

    Public Function LoadNewFromShow(ByVal settings As List(Of ISettings)) As Show
        'Pre-conditon application is connected to a show or has created a new show

        'Open document
        Dim xDoc = OpenFile()

        Me.SetVersion(xDoc)

        'Handles the case of loading a V3 file in the current version
        'The saver will be set up in load() so we don't need to set it up although we will need to change the load
        If Me._version = SaveVersion.V3 Then
            Me.Loader = New V3.Version3NewFromShow
        Else
            Me.Loader = New V3.Version3NewFromShowConverter
            ' The suffix is appended to the whole name, extension included: Show.avs becomes
            ' Show.avs- Copy.avs.
            Me._fileName = Me.FileName & "- Copy.avs"
        End If

        Return Load(xDoc, settings)

    End Function

    ''' <summary>
    ''' A missing file and an XML parse error both raise FileFailedToOpen before throwing. Other IO
    ''' errors propagate without the event.
    ''' </summary>
    Private Function OpenFile() As Xml.Linq.XDocument
        If Not File.Exists(FileName) Then
            RaiseEvent FileFailedToOpen(Me, FileName)
            Throw New Exception("File not found.")
        End If
        Try
            'Open document
            Return Xml.Linq.XDocument.Load(FileName)

        Catch ex As XmlException
            'Xml.Linq should throw an XmlException
            RaiseEvent FileFailedToOpen(Me, FileName)
            Throw New Exceptions.FileFormatException
        End Try
    End Function

#End Region

#Region "Helpers"
    Private Function CreateWriter() As XmlWriter
        Dim writerSettings As New XmlWriterSettings
        writerSettings.Indent = True
        ' Closing the writer also closes the file it opened.
        writerSettings.CloseOutput = True
        CreateWriter = XmlWriter.Create(FileName, writerSettings)
    End Function

    Private Sub CheckForFile()
        'Check for file
        If File.Exists(FileName) Then
            'We have an existing file. Save current file as version, and resave current file, which will be overwritten
            If ShouldSaveMultipleBackups Then
                SaveMultipleBackups()
            Else
                SaveSingleBackup()
            End If
        End If
    End Sub

    Private Sub SaveSingleBackup()
        Dim fileNameOnly = Path.GetFileNameWithoutExtension(FileName)
        Dim filePath = Path.Combine(Path.GetDirectoryName(FileName), fileNameOnly + "_backup.avs")
        ' Only one single backup exists, replaced on every save: Show.avs is copied to
        ' Show_backup.avs beside it.
        File.Copy(FileName, filePath, True)
    End Sub

    Private Sub SaveMultipleBackups()
        Dim fileNameOnly = Path.GetFileNameWithoutExtension(FileName)

        ' For Show.avs the copies go to Show_backups\Show_backup_<timestamp>.avs in the same
        ' folder.
        Dim backupFolder = Path.Combine(Path.GetDirectoryName(FileName), fileNameOnly + "_backups")
        If Not Directory.Exists(backupFolder) Then
            Directory.CreateDirectory(backupFolder)
        End If

        Dim backupFiles = Directory.GetFiles(backupFolder, fileNameOnly + "_backup_*")

        ' if we have too many backup files, delete the old one
        If backupFiles.Count > BACKUP_FILES_TO_SAVE Then
            ' The oldest backup is picked by file creation time, not by the timestamp in its name.
            Dim oldestFile = backupFiles(0)
            Dim oldestDate = File.GetCreationTime(oldestFile)
            For Each f In backupFiles
                Dim fDate = File.GetCreationTime(f)
                If fDate < oldestDate Then
                    oldestDate = fDate
                    oldestFile = f
                End If
            Next

            File.Delete(oldestFile)
        End If

        ' The timestamp runs to milliseconds and sorts in time order as text. A second save within
        ' the same millisecond overwrites the first copy.
        Dim filePath = Path.Combine(backupFolder, String.Format("{0}_backup_{1}.avs", fileNameOnly, DateTime.Now.ToString("yyyyMMddHHmmssfff")))
        File.Copy(FileName, filePath, True)
    End Sub

    Private Sub GetVersion(ByVal xDoc As XDocument)
        Me.SetVersion(xDoc)

        Me.CreateLoaderSaver()
    End Sub

    ''' <summary>
    ''' Compares the first version element's value exactly with 0, 1.1, 2 and 3. Any other number
    ''' leaves _version as it was, which is V3 for a fresh Disk.
    ''' </summary>
    Private Sub SetVersion(ByVal xDoc As XDocument)
        Dim versionNumber As Double = 0
        versionNumber.ParseDouble(xDoc.Descendants(XName.Get("version")).Value)
        If versionNumber.Equals(0) Then
            _version = SaveVersion.Unknown
        ElseIf versionNumber.Equals(1.1) Then
            _version = SaveVersion.V1
        ElseIf versionNumber.Equals(2) Then
            _version = V2Node.V2_VERSION
        ElseIf versionNumber.Equals(3) Then
            _version = V3Node.V3_VERSION
        End If
    End Sub

    Private Sub CreateLoaderSaver()
        ' Only V3 files load directly. Unknown, V1 and V2 go through the converter and get a new
        ' name, so Show.avs becomes Show.avs.converted.avs and a later save writes there.
        If Me._version = SaveVersion.V3 Then
            Me.Loader = New V3.Version3Loader
        Else
            Me.Loader = New V3.Version3Converter
            Me._fileName = Me.FileName & ".converted.avs"
        End If

        ' The saver is given the Show held now, and assigning Show later does not change what it
        ' received.
        Me.Saver = New V3.Version3Saver(Me.Show)
    End Sub

#End Region

End Class
End Namespace
