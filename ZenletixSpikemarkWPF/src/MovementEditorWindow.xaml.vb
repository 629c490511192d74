Imports Zenletix.SpikemarkWPF.ViewModels
Imports Microsoft.Win32
Imports Zenletix.SpikemarkCore
Imports System.Windows
Imports System.Windows.Threading

''' <summary>
''' Shows one editor view model at a time. Its BackingGoableVM.IsEditing is True only while it
''' is shown. The window's position and size are saved to the registry.
''' </summary>
Public Class MovementEditorWindow

    Private _moveTimer As DispatcherTimer
    Private _windowLoaded = False

    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' setup the move timer so the window position is saved after any move
        _moveTimer = New DispatcherTimer()
        ' Every move or resize restarts this 500 ms timer. The registry is written once, 500
        ' ms after the last change.
        _moveTimer.Interval = TimeSpan.FromMilliseconds(500)
        AddHandler _moveTimer.Tick, AddressOf OnMoveTimerTick

        ' Add any initialization after the InitializeComponent() call.
    End Sub

    Private _goableEditorVM As BaseGoableEditorVM
    Public Property Content As BaseGoableEditorVM
        Get
            Return _goableEditorVM
        End Get
        Set(value As BaseGoableEditorVM)
            If value Is _goableEditorVM Then Return
            ' The outgoing view model's backing item is released from editing before the swap.
            If _goableEditorVM IsNot Nothing AndAlso _goableEditorVM.BackingGoableVM IsNot Nothing Then
                _goableEditorVM.BackingGoableVM.IsEditing = False
            End If
            _goableEditorVM = value
            movementEditor.Content = _goableEditorVM?.GetEditorControl()
            DataContext = _goableEditorVM
            Title = If(_goableEditorVM?.WindowTitle, "")
            If _goableEditorVM IsNot Nothing AndAlso _goableEditorVM.BackingGoableVM IsNot Nothing Then
                _goableEditorVM.BackingGoableVM.IsEditing = True
            End If
        End Set
    End Property

    ''' <summary>
    ''' Closing or unloading ends editing on the current backing item.
    ''' </summary>
    Private Sub MovementEditorWindow_Unloaded(sender As Object, e As RoutedEventArgs) Handles Me.Unloaded
        If Content IsNot Nothing AndAlso Content.BackingGoableVM IsNot Nothing Then
            Content.BackingGoableVM.IsEditing = False
        End If
    End Sub

    Private Sub HandlePreviewKeyDown(sender As Object, e As System.Windows.Input.KeyEventArgs) Handles Me.PreviewKeyDown
        ' ENTER in a text box saves the editor's changes.
        If Content?.SaveChangesOnReturnKeyPressCmd.CanExecute(e) Then Content.SaveChangesOnReturnKeyPressCmd.Execute(e)
        If e.Key <> System.Windows.Input.Key.Escape Then Return

        ' cancel the changes and close the editor on ESC
        Content?.CancelChangesCmd.Execute(Nothing)
        Close()
    End Sub

    ' save dialog position to the registry
    Private Sub WindowLocationChanged(sender As Object, e As EventArgs) Handles Me.LocationChanged
        _moveTimer.Stop()
        ' Moves before Loaded are not saved, so the initial placement does not overwrite
        ' stored values.
        If Not _windowLoaded Then Return
        _moveTimer.Start()
    End Sub

    Private Sub OnMoveTimerTick(sender As Object, e As EventArgs)
        _moveTimer.Stop()
        If Not _windowLoaded Then Return

        ' store variables for later use
        Try
            ' Opened writable because values are set below.
            Dim key As RegistryKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(SpikemarkCore.Authorization.REGISTRY_PATH, True)

            ' create if non existent (this shouldn't happen)
            If key Is Nothing Then
                key = Registry.CurrentUser.CreateSubKey(SpikemarkCore.Authorization.REGISTRY_PATH, True)
            End If

            'save dialog position to the registry
            key.SetValue(SpikemarkCore.Authorization.MOVE_EDITOR_TOP, Top)
            key.SetValue(SpikemarkCore.Authorization.MOVE_EDITOR_LEFT, Left)

            ' Width and Height are in device-independent units, as WPF reports them.
            key.SetValue(SpikemarkCore.Authorization.MOVE_EDITOR_WIDTH, Width)
            key.SetValue(SpikemarkCore.Authorization.MOVE_EDITOR_HEIGHT, Height)

            ' close the key
            key.Close()

        Catch ex As Exception
        Finally

        End Try

    End Sub

    Private Sub WindowLoaded(sender As Object, e As RoutedEventArgs)
        _windowLoaded = True

    End Sub

    Private Sub WindowSizeChanged(sender As Object, e As SizeChangedEventArgs)

        _moveTimer.Stop()
        ' Resizes share the same debounce timer as moves.
        If Not _windowLoaded Then Return
        _moveTimer.Start()

    End Sub


End Class
