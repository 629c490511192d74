' Builds a collection of OSC Command objects from an XML library document, along with its name,
' description and version. The path constructor loads the file through OpenFile and then
' LoadLibrary. The XDocument constructor skips the file step. Both first call the empty
' constructor, so Commands exists before LoadLibrary appends to it.
Imports System.Xml.Linq
Imports System.Xml.XPath
Imports System.IO

Namespace OpenSoundControl
Public Class Library
    Inherits BaseComponent

    Public Event FileFailedToOpen(sender As Object, filePath As String)
    Public Property Commands As ObjectModel.ObservableCollection(Of Command)
        Set(value As ObjectModel.ObservableCollection(Of Command))
            _commands = value
            Me.NotifyPropertyChanged("Commands")
        End Set
        Get
            Return _commands
        End Get
    End Property

    Public Sub New(path As String)
        Me.New()
        Me.FileName = path
        ' OpenFile throws on a missing or malformed file, so construction fails and no partly
        ' loaded Library is returned.
        LoadLibrary(OpenFile())
    End Sub

    Public Sub New(ByVal xDoc As XDocument)
        Me.New()
        LoadLibrary(xDoc)
    End Sub

    Public Sub New()
        Me.FileName = ""
        Me.Commands = New ObjectModel.ObservableCollection(Of Command)
    End Sub


    Private _commands As ObjectModel.ObservableCollection(Of Command)
    Private _fileName As String

    ''' <value>The path to the XML file for this library.</value>
    Public Property FileName As String
        Set(value As String)
            ' Notification fires only on a real change, so setting the same value twice raises
            ' PropertyChanged once.
            If _fileName <> value Then
                _fileName = value
                Me.NotifyPropertyChanged("FileName")
            End If
        End Set
        Get
            Return _fileName
        End Get
    End Property

    Private _name As String

    Public Property Name As String
        Set(value As String)
            ' VB string comparison treats Nothing and "" as equal, so changing one to the other
            ' raises no notification.
            If _name <> value Then
                _name = value
                Me.NotifyPropertyChanged("Name")
            End If
        End Set
        Get
            Return _name
        End Get
    End Property

    Private _description As String

    Public Property Description As String
        Set(value As String)
            If _description <> value Then
                _description = value
                Me.NotifyPropertyChanged("Description")
            End If
        End Set
        Get
            Return _description
        End Get
    End Property

    Private _version As Double

    Public Property Version As Double
        Set(value As Double)
            ' Differences under 0.001 count as equal: 1.0 to 1.0005 is ignored, while 1.0 to 1.01
            ' stores and notifies.
            If Not (Math.Abs(_version - value) < 0.001) Then
                _version = value
                Me.NotifyPropertyChanged("Version")
            End If
        End Set
        Get
            Return _version
        End Get
    End Property

    ''' <summary>
    ''' Add the information from an XDocument to this library.
    ''' </summary>
    Private Sub LoadLibrary(ByVal xDoc As XDocument)

        ' Populate the name, description and version
        XMLHelper.ParseString(Me.Name, xDoc.Descendants("libraryName").Value)
        ' The VB Value axis property reads only the first matching descendant and yields Nothing
        ' when none exists.
        XMLHelper.ParseString(Me.Description, xDoc.Descendants("libraryDescription").Value)
        XMLHelper.ParseDouble(Me.Version, xDoc.Descendants("libraryVersion").Value)

        ' Now populate the commands.
        Dim commandList As IEnumerable(Of XElement) = xDoc.Descendants("command")
        ' Every command element at any depth becomes a Command, in document order. Each Add raises
        ' the collection's change notification.
        For Each cmd As XElement In commandList
            Me.Commands.Add(New Command(cmd))
        Next
    End Sub

    ''' <summary>
    ''' Transform the file data into an XMLDoc and return it.
    ''' </summary>
    Private Function OpenFile() As XDocument

        If IO.File.Exists(Me.FileName) = False Then
            RaiseEvent FileFailedToOpen(Me, Me.FileName)
            ' The event is raised before the throw, so listeners hear about the failure even
            ' though the caller gets an exception.
            Throw New Exception("File not found.")
        End If

        Dim xDoc As XDocument
        Try
            xDoc = XDocument.Load(Me.FileName)
        Catch ex As System.Xml.XmlException
            RaiseEvent FileFailedToOpen(Me, Me.FileName)
            ' Only XML parse errors are turned into FileFormatException; other load errors
            ' propagate unchanged.
            Throw New FileFormatException
        End Try

        Return xDoc
    End Function
End Class

End Namespace
