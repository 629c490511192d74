' Opens a single shared movement editor window for a preset view model and restores the window's
' saved position and size from the current user's registry. SecureExecute accepts only a PresetVM,
' rebuilds the window when none exists or the last one is no longer visible, and then shows the
' view model's editor view model as the window's content. Building a window first closes every
' open MovementEditorWindow, so only one editor is left on screen. Geometry that cannot be read or
' parsed is ignored, and the window opens at its default size and place.
Imports System.Windows
Imports Zenletix.SpikemarkCore
Imports Zenletix.SpikemarkCore.Auth.Aspects
Imports Zenletix.SpikemarkWPF.ViewModels.Presets
Imports Microsoft.Win32

Namespace Commands.PresetCommands
    Public Class EditPresetCommand
        Inherits SecuredCommand

        ''' <summary>
        ''' Shared by every instance of the command, so all of them reuse one editor window.
        ''' </summary>
        Private Shared _editorWindow As MovementEditorWindow

        Protected Overrides Function SecureCanExecute(ByVal parameter As Object) As Boolean
            Return TypeOf parameter Is PresetVM
        End Function

        Private _Name As String = "Edit Preset"
        Protected Overrides ReadOnly Property Name As String
            Get
                Return _Name
            End Get
        End Property

        <AuthorizationAspect(PermissionName:="Goable Editor")>
        Protected Overrides Sub SecureExecute(ByVal parameter As Object)
            If TypeOf parameter Is PresetVM Then
                If _editorWindow Is Nothing Then
                    CreateNewMovementEditorWindow()
                End If
                ' A window that has been closed is no longer visible, and a closed WPF window
                ' cannot be shown again, so a fresh one is built.
                If (Not _editorWindow.IsVisible) Then
                    CreateNewMovementEditorWindow()
                End If

                ' Cast to the base view model type to reach GetEditorVM.
                Dim ttGoableVM = CType(parameter, ViewModels.BaseGoableVM)

                _editorWindow.Content = ttGoableVM.GetEditorVM
                _editorWindow.Show()
            End If
        End Sub

        Private Sub CreateNewMovementEditorWindow()
            ' Closes any editor window still open, including ones this field no longer refers to.
            CloseMovementEditorIfOpen()

            _editorWindow = New MovementEditorWindow
            ' Any exception from the registry or from Double.Parse is swallowed, and the window
            ' keeps its default geometry.
            Try
                ' The key is opened writable and created if it is missing.
                Dim mtrEdtr As RegistryKey = Registry.CurrentUser.OpenSubKey(SpikemarkCore.Authorization.REGISTRY_PATH, True)
                If mtrEdtr Is Nothing Then
                    mtrEdtr = Registry.CurrentUser.CreateSubKey(SpikemarkCore.Authorization.REGISTRY_PATH, True)
                End If

                Dim pwr2MoveEdtrTop = mtrEdtr.GetValue(SpikemarkCore.Authorization.MOVE_EDITOR_TOP)
                Dim pwr2MoveEdtrLeft = mtrEdtr.GetValue(SpikemarkCore.Authorization.MOVE_EDITOR_LEFT)
                Dim pwr2MoveEdtrWidth = mtrEdtr.GetValue(SpikemarkCore.Authorization.MOVE_EDITOR_WIDTH)
                Dim pwr2MoveEdtrHeight = mtrEdtr.GetValue(SpikemarkCore.Authorization.MOVE_EDITOR_HEIGHT)
                mtrEdtr.Close()

                If pwr2MoveEdtrTop IsNot Nothing And pwr2MoveEdtrLeft IsNot Nothing Then
                    Dim workingArea As Rect = SystemParameters.WorkArea
                    Dim nwTop As Double = Double.Parse(pwr2MoveEdtrTop.ToString())
                    Dim nwLeft As Double = Double.Parse(pwr2MoveEdtrLeft.ToString())
                    ' The clamp uses the window's size at this point, before the saved size below
                    ' is applied. For example, with a work area from 0 to 1040 and a height of
                    ' 600, a saved top of 900 becomes Max(0, Min(900, 440)) = 440.
                    _editorWindow.Top = Math.Max(workingArea.Top, Math.Min(nwTop, workingArea.Bottom - _editorWindow.Height))
                    _editorWindow.Left = Math.Max(workingArea.Left, Math.Min(nwLeft, workingArea.Right - _editorWindow.Width))
                End If
                If pwr2MoveEdtrWidth IsNot Nothing And pwr2MoveEdtrHeight IsNot Nothing Then
                    ' Each dimension has a floor of 100, so a saved width of 50 becomes 100.
                    _editorWindow.Width = Math.Max(100, Double.Parse(pwr2MoveEdtrWidth.ToString))
                    _editorWindow.Height = Math.Max(100, Double.Parse(pwr2MoveEdtrHeight.ToString))
                End If
            Catch ex As Exception

            End Try

            ' Makes the editor owned by the main window.
            _editorWindow.Owner = Application.Current.MainWindow
        End Sub

        Private Sub CloseMovementEditorIfOpen()

            For Each wnd As MovementEditorWindow In Application.Current.Windows.OfType(Of MovementEditorWindow)
                If Not wnd Is Nothing Then
                    wnd.Close()
                End If
            Next
        End Sub
    End Class
End Namespace
