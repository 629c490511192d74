' Shows a library of Open Sound Control commands read from an XML file and lets the user choose
' one to insert. The window is its own binding source, so Library and SelectedCommand raise
' PropertyChanged for the view. It opens with the stagehand's last library and can browse to
' another file. Selecting a row updates SelectedCommand, which the caller reads after a true
' result.
Imports sml = Zenletix.SpikemarkCore.OpenSoundControl
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls

''' <summary>
''' Interaction logic for OSCCommandLibraryDialog.xaml
''' </summary>
Public Class OSCCommandLibraryDialog
    Implements INotifyPropertyChanged
    Private _stagehand As SpikemarkCore.OSCStagehand
    Private _library As sml.Library
    Private _selectedCommand As sml.Command
    Public Sub New(ByVal hand As SpikemarkCore.OSCStagehand)
        ' This call is required by the designer.
        InitializeComponent()


        ' Add any initialization after the InitializeComponent() call.
        Me.DataContext = Me
        ' Gives bindings a command object before any file loads or any row is chosen.
        Me.SelectedCommand = New sml.Command

        _stagehand = hand
        ' Any failure, such as a missing or unreadable last path, leaves an empty library so the
        ' dialog still opens.
        Try
            LoadXml(hand.LastLibrary)
        Catch ex As Exception
            Library = New sml.Library

        End Try
    End Sub
    Public Property Library As sml.Library
        Get
            Return _library
        End Get
        Set(ByVal value As sml.Library)
            _library = value
            NotifyPropertyChanged("Library")
        End Set
    End Property
    Public Property SelectedCommand As sml.Command
        Get
            Return _selectedCommand
        End Get
        Set(ByVal value As sml.Command)
            _selectedCommand = value
            NotifyPropertyChanged("SelectedCommand")
        End Set
    End Property
    Private Sub libraryBrowse_Click(sender As Object, e As RoutedEventArgs)
        Dim dlg As New Microsoft.Win32.OpenFileDialog
        dlg.Multiselect = False
        dlg.Filter = "XML files (*.xml)|*.xml"
        dlg.InitialDirectory = _stagehand.LastLibrary
        Dim result As Boolean? = dlg.ShowDialog()
        If result = True Then
            Try
                LoadXml(dlg.FileName)
                ' Runs only after LoadXml succeeds, so a bad file never replaces the remembered
                ' path.
                _stagehand.LastLibrary = dlg.FileName
            Catch ex As Exception
                MessageBox.Show(ex.Message, "Command Library", MessageBoxButton.OK, MessageBoxImage.Error)
            End Try
        End If

    End Sub
    Private Sub LoadXml(ByVal path As String)
        Library = New sml.Library(path)
        txtLibraray.Text = path
        ' Highlights the first command of the newly loaded library.
        lvCommands.SelectedIndex = 0
    End Sub
#Region "INotifyPropertyChanged Members"

    Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged

#End Region
    Private Sub NotifyPropertyChanged(ByVal propName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
    End Sub
    Private Sub selectedCommandChanged(sender As Object, e As SelectionChangedEventArgs)
        Dim grid As ListView = CType(sender, ListView)

        ' Nothing when the selection is cleared, for example while the list is repopulated.
        SelectedCommand = CType(grid.SelectedItem, sml.Command)

    End Sub
    Private Sub InsertCommand_click(sender As Object, e As RoutedEventArgs)
        ' No check is made that a command is chosen before closing.
        Me.DialogResult = True
        Close()
    End Sub
End Class
