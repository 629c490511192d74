' Keeps one shared, observable list of machine library items and moves it to and from XML through
' a version 2 saver and loader. The default library is an XML file under the user's application
' data folder, and a backup copy of it is taken before each load from that file. Loading the
' default library prefers that file and merges its items into the library embedded in the
' assembly. It falls back to the embedded library alone when the file or its folder is missing.
' Save writes a snapshot of the current items, and Load replaces them.
Imports System.Collections.ObjectModel
Imports System.Reflection
Imports System.Xml.Serialization
Imports ZENLETIX.Logging
Imports Zenletix.SpikemarkCore.Persistence.V2

Namespace MachineLibrary
Public Class MachineLibrary

    'a singleton
    Private Shared _instance As MachineLibrary

    ''' <summary>
    ''' Load replaces this field rather than only clearing it, so a reference taken from Items
    ''' before a load still points to the old collection.
    ''' </summary>
    Private _items As New ObservableCollection(Of MachineLibraryItem)
    ''' <summary>
    ''' Both paths are in the same folder under the application data directory, and the backup is
    ''' overwritten on each load from disk.
    ''' </summary>
    Public Shared ReadOnly DEFAULT_LIBRARY_PATH = System.Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) & "\Spikemark Library\DefaultLibrary.xml"
    Public Shared ReadOnly DEFAULT_LIBRARY_BACKUP_PATH = String.Format("{0}\Spikemark Library\DefaultLibrary_Backup.xml", System.Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData))


    Private _saver As New Version2LibrarySaver
    Private _loader As New Version2LibraryLoader


    Public Shared ReadOnly Property Instance() As MachineLibrary
        Get
            If _instance Is Nothing Then
                _instance = New MachineLibrary()
            End If
            Return _instance
        End Get
    End Property

    Public ReadOnly Property Items() As ObservableCollection(Of MachineLibraryItem)
        Get
            Return _items
        End Get
    End Property


    Public Sub Add(item As MachineLibraryItem)
        _items.Add(item)
    End Sub

    Public Sub Remove(item As MachineLibraryItem)
        _items.Remove(item)
    End Sub

    Public Sub Save(writer As Xml.XmlWriter)
        ' The saver gets a List copy, so later changes to the observable collection do not change
        ' what it holds.
        _saver.Library = _items.ToList()
        _saver.Save(writer, Nothing)
    End Sub

    Public Sub Load(xDoc As Xml.Linq.XDocument)
        ' The old collection is emptied before the field is swapped for the collection the loader
        ' builds from the document.
        Items.Clear()
        _items = _loader.Load(xDoc)
    End Sub


    Public Sub SaveAsDefaultLibary()
        ' The folder must exist before XmlWriter.Create opens a file inside it.
        If Not IO.Directory.Exists(IO.Path.GetDirectoryName(DEFAULT_LIBRARY_PATH)) Then
            IO.Directory.CreateDirectory(IO.Path.GetDirectoryName(DEFAULT_LIBRARY_PATH))
        End If

        Dim xmlWriterSettings = New Xml.XmlWriterSettings()
        xmlWriterSettings.Indent = True
        ' CloseOutput makes writer.Close also close the file stream that the writer opened.
        xmlWriterSettings.CloseOutput = True
        Try
            Dim writer = Xml.XmlWriter.Create(DEFAULT_LIBRARY_PATH, xmlWriterSettings)
            Save(writer)
            writer.Close()
        Catch ex As IO.DirectoryNotFoundException
            ActivityLog.LogError("Machine Library", "Could not save default library.")
            ActivityLog.LogException(ex, "Machine Library")
        End Try

    End Sub

    Public Sub LoadDefaultLibrary()
        ' Both the folder and the file must exist; otherwise the library comes from the assembly
        ' resource.
        If IO.Directory.Exists(IO.Path.GetDirectoryName(DEFAULT_LIBRARY_PATH)) AndAlso IO.File.Exists(DEFAULT_LIBRARY_PATH) Then
            LoadDefaultLibraryFromDisk()
        Else
            LoadEmbeddedDefaultLibrary()
        End If
    End Sub

    Private Sub LoadDefaultLibraryFromDisk()
        'backup
        Try
            ' A failed copy is logged, and loading still goes on.
            IO.File.Copy(DEFAULT_LIBRARY_PATH, DEFAULT_LIBRARY_BACKUP_PATH, True)
        Catch ex As IO.IOException
            ActivityLog.LogException(ex)
        End Try
        Try
            'load from disk
            Dim userLibrary = GetEmmbededLibrary()
            ' Malformed XML here goes to the outer Catch, which logs it before any Load, so the
            ' current items stay as they are.
            Dim diskUserLibrary = Xml.Linq.XDocument.Load(DEFAULT_LIBRARY_PATH)
            'if machine library is invalid, will overwrite it
            If userLibrary Is Nothing Then Return

            Dim userLibraryElement = userLibrary.Descendants(XName.Get("library"))
            ' With no library element in the embedded document there is nothing to merge into, so
            ' the disk file is loaded as it is.
            If userLibraryElement.Count = 0 Then
                LoadDisckLibraryOnly()
                Return
            End If
            ' Each embedded item is keyed by its name text followed by its positionScale text,
            ' e.g. name Crane and scale 2 give the key Crane2.
            Dim userMachines = (From item In userLibraryElement.Descendants(XName.Get("item"))
                Let name = item.Descendants(XName.Get("name")).Value
                Let scale = item.Descendants(XName.Get("positionScale")).Value
                Select name & scale).ToList()

            Dim diskLibraryElements = GetUserLibraryElements(diskUserLibrary)
            ' A disk file without a library element is ignored, and the embedded library is used
            ' instead.
            If diskLibraryElements.Count = 0 Then
                LoadEmbeddedDefaultLibrary()
                Return
            End If

            Dim mechineLibraryElements = diskLibraryElements.Descendants(XName.Get("item"))
            For Each item In mechineLibraryElements
                Dim name As String = item.Descendants(XName.Get("name")).Value
                Dim scale As String = item.Descendants(XName.Get("positionScale")).Value
                Dim key As String = name & scale
                ' Disk items whose key matches an embedded item are skipped, so the embedded
                ' version wins; e.g. a disk Crane2 is dropped while a disk Hoist1 is appended to
                ' the embedded root.
                If Not userMachines.Contains(key) Then
                    userLibrary.Root.Add(item)
                End If
            Next
            ' The merged embedded document, not the disk file, becomes the loaded library.
            Load(userLibrary)
        Catch ex As Exception
            ActivityLog.LogError("Machine Library", "Could not load default library from disk.")
            ActivityLog.LogException(ex, "Machine Library")
        End Try
    End Sub

    Private Function GetUserLibraryElements(xDoc As Xml.Linq.XDocument) As IEnumerable(Of Xml.Linq.XElement)
        Return xDoc.Descendants(Xml.Linq.XName.Get("library"))
    End Function

    Private Function GetEmmbededLibrary() As Xml.Linq.XDocument
        ' The resource is copied into a memory stream, which is then rewound to position 0 so
        ' XDocument reads it from the start.
        Dim userLibraryStream = Assembly.GetExecutingAssembly().GetManifestResourceStream("Zenletix.SpikemarkCore.DefaultLibrary.xml")
        Dim userDefaultStream = New System.IO.MemoryStream()
        userLibraryStream.CopyTo(userDefaultStream)
        Try
            userDefaultStream.Position = 0
            Return Xml.Linq.XDocument.Load(userDefaultStream)
        Catch ex As Exception
            ActivityLog.LogError("Machine Library", "Could not load embedded default library.")
            ActivityLog.LogException(ex, "Machine Library")
            Return Nothing
        End Try
    End Function

    Private Sub LoadDisckLibraryOnly()
        Try
            Dim diskUserLibrary = Xml.Linq.XDocument.Load(DEFAULT_LIBRARY_PATH)
            Load(diskUserLibrary)
        Catch ex As Exception
            ActivityLog.LogError("Machine Library", "Could not load default library from disk.")
            ActivityLog.LogException(ex, "Machine Library")
        End Try
    End Sub

    Private Sub LoadEmbeddedDefaultLibrary()
        Dim xDoc = GetEmmbededLibrary()
        ' Without a readable embedded library, the current items are kept.
        If xDoc Is Nothing Then Return

        Load(xDoc)
    End Sub

End Class
End Namespace
