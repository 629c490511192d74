Imports System.ComponentModel
Imports Zenletix.SpikemarkCore, Zenletix.SpikemarkCore.Auth.Aspects
Imports Zenletix.SpikemarkWPF.Commands
Imports Microsoft.Win32
Imports System.Windows, System.Windows.Media

Namespace ViewModels.Visuals
''' <summary>
''' ViewModel for seletion of a file name for a texture/material to display
''' </summary>
Public Class SingleFaceMaterialVM
    Inherits BaseViewModel
    ''' <summary>
    ''' Holds the file name. This VM exposes it and re-raises its changes.
    ''' </summary>
    Private _backingFile As FileSelection
    Private _faceIndex As ModelFaceType ' The backing file's texture is applied to this face of the model
    ''' <summary>
    ''' A function that checks whether a filename is valid or not.
    ''' </summary>
    Public Delegate Function ValidateFileNameDelegate(fileName As String) As Boolean
    Private _validateFileName As ValidateFileNameDelegate
    Private _label As String

    ''' <summary>
    ''' Resolved once, before the first instance is created, so Application.Current and the
    ''' "ErrorBrush" resource must exist by then. FindResource throws if the key is missing.
    ''' </summary>
    Private Shared _invalidFileBrush As Brush = CType(Application.Current.FindResource("ErrorBrush"), Brush)
    Private _isValidFile As Boolean
    ''' <summary>
    ''' Gets or sets whether the selected texture file is a valid file or not.
    ''' </summary>
    Public Property IsValidFile As Boolean
        Get
            Return _isValidFile
        End Get
        Set(value As Boolean)
            ' When the value changes, InvalidFileBrush is raised too because it is derived from
            ' this value.
            If _isValidFile = value Then Exit Property
            _isValidFile = value
            NotifyPropertyChanged(NameOf(IsValidFile))
            NotifyPropertyChanged(NameOf(InvalidFileBrush))
        End Set
    End Property
    ''' <summary>
    ''' Gets whether the texture should show the error pink texture or not.
    ''' </summary>
    Public ReadOnly Property InvalidFileBrush As Brush
        Get
            Return If(IsValidFile, Nothing, _invalidFileBrush)
        End Get
    End Property
    ''' <summary>
    ''' Raised with this VM's face after every FileName change in the backing file, whoever made it.
    ''' Listeners rebuild only that face.
    ''' </summary>
    Public Event MaterialChanged(sender As Object, e As ModelFaceType)
    ''' <summary>
    ''' Gets or sets the full path to the selected immutable texture file. Setting it triggers the OnBackingFileSelectionPropertyChanged method.
    ''' </summary>
    Public Property MaterialFileName As String
        Get
            Return _backingFile.FileName
        End Get
        <AuthorizationAspect(PermissionName:="Wagon Style")>
        Set
            ' The setter carries the Wagon Style permission aspect, and both command handlers
            ' catch UnauthorizedAccessException around it. Change notification arrives through the
            ' backing file's PropertyChanged, not from here.
            _backingFile.FileName = Value
        End Set
    End Property
    ''' <summary>
    ''' Gets or sets the label descirbing the face that the selected texture will be applied to
    ''' </summary>
    Public Property Label As String
        Get
            Return _label
        End Get
        Set(value As String)
            If _label = value Then Exit Property
            _label = value
            NotifyPropertyChanged(NameOf(Label))
        End Set
    End Property
    ''' <summary>
    ''' Gets or sets the command for selecting a Material file name.
    ''' </summary>
    Public Property SelectFileNameCommand As RelayCommand
    ''' <summary>
    ''' Gets or sets the command to clear the selected Material filename.
    ''' </summary>
    Public Property ClearFileNameCommand As RelayCommand
    ''' <summary>
    ''' True if the texture has no filename. Used to disable the clear button.
    ''' </summary>
    Public ReadOnly Property IsEmpty As Boolean
        Get
            ' Has no field of its own; it is re-raised together with MaterialFileName when the
            ' backing file changes.
            Return String.IsNullOrEmpty(MaterialFileName)
        End Get
    End Property
    ''' <summary>
    ''' Constructor 
    ''' </summary>
    ''' <param name="faceIndex">The element of a SceneryVisual that the texture will be applied to.</param>
    ''' <param name="label">Gets or sets the label descirbing the face that the selected texture will be applied to</param>
    ''' <param name="backingFile">The file selection supporting selecting files from the filesystem. Essentially, the Model.</param>
    Public Sub New(faceIndex As ModelFaceType, label As String, backingFile As FileSelection)
        MyBase.New(isReadOnly:=False)
        If backingFile Is Nothing Then Throw New ArgumentNullException(NameOf(backingFile), _
                                                                        "Backing file cannot be null.")

        _backingFile = backingFile
        ' Never detached here, so the backing file keeps a reference to this VM for as long as it
        ' lives.
        AddHandler _backingFile.PropertyChanged, AddressOf Me.OnBackingFileSelectionPropertyChanged
        _validateFileName = AddressOf backingFile.ValidateFileName
        _faceIndex = faceIndex
        Me.Label = label
        ' Set directly because no FileName change event fires for a value the backing file already
        ' holds.
        IsValidFile = _validateFileName(Me.MaterialFileName)
        InitializeCommands()
    End Sub

    Private Sub InitializeCommands()
        Me.SelectFileNameCommand = New RelayCommand(AddressOf Me.SelectFileName, Nothing, Nothing)
        Me.ClearFileNameCommand = New RelayCommand(AddressOf Me.ClearFileName, Nothing, Nothing)
    End Sub
    ''' <summary>
    ''' Command handler for selecting a new texture filename
    ''' </summary>
    ''' <remarks>Uses a file selection dialog to find filenames. If the 
    ''' user selects a filename, it becomes the new selected Material filename.</remarks>
    Public Sub SelectFileName()
        Dim dialog As New OpenFileDialog
        ' Extensions {".png", ".jpg"} give "*.png;*.jpg", so the filter becomes "Image Files
        ' (*.png;*.jpg)|*.png;*.jpg".
        Dim filter As String = "*" & String.Join(";*", _backingFile.AllowedExtensions)
        dialog.Filter = $"Image Files ({filter})|{filter}"
        dialog.Title = $"Select Material File"

        ' ShowDialog returns a nullable Boolean; cancel (False) or Nothing leaves the file
        ' unchanged.
        If dialog.ShowDialog Then
            Try
                Me.MaterialFileName = dialog.FileName
            Catch ex As UnauthorizedAccessException
                MessageBox.Show($"Error: {ex.Message}", _
                    $"User does not have permissions to change the selected file.", _
                    MessageBoxButton.OK, MessageBoxImage.Error)
            End Try
        End If
    End Sub
    ''' <summary>
    ''' Command handler for clearing the selected Material filename
    ''' </summary>
    Public Sub ClearFileName()
        Try
            ' Empty string counts as no file: IsEmpty becomes True and the controllers clear this
            ' face's material.
            Me.MaterialFileName = ""
        Catch ex As UnauthorizedAccessException
            MessageBox.Show($"Error: {ex.Message}", _
                $"User does not have permissions to change the selected file.", _
                MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub
    ''' <summary>
    ''' Respond to FileName changes in the backing file.
    ''' </summary>
    ''' <param name="sender">Object representing the sender of the event.</param>
    ''' <param name="e">Event arguments associated with the property changed event.</param>
    Public Sub OnBackingFileSelectionPropertyChanged(sender As Object, _
                                                     e As System.ComponentModel.PropertyChangedEventArgs)
        ' Other backing-file properties are ignored. Validity is updated before MaterialChanged so
        ' listeners see the current IsValidFile.
        If e.PropertyName = "FileName" Then
            NotifyPropertyChanged(NameOf(MaterialFileName))
            NotifyPropertyChanged(NameOf(IsEmpty))
            Me.IsValidFile = _validateFileName(MaterialFileName)
            RaiseEvent MaterialChanged(Me, _faceIndex)
        End If
    End Sub
End Class
End Namespace
