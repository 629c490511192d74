' Shows the editor view model of a selected goable in one movement editor window, shared by every
' instance of this command. Execute builds a new window when none exists or the last one is no
' longer visible. CreateNewMovementEditorWindow first closes all open editor windows, then
' restores the last size and position from the current user's registry and keeps the window inside
' the desktop work area. Each Execute also rereads the time-unit display setting from the registry
' and passes it to the editor view model. Instances built as read-only never execute.
Imports System.Linq
Imports Zenletix.SpikemarkWPF.ViewModels
Imports Microsoft.Win32
Imports Zenletix.SpikemarkCore
Imports System.Windows

Namespace Commands.CueCommands

    Public Class EditMovementOrTriggerCommand
        Inherits BaseCommand

        ''' <summary>
        ''' Shared, so all instances reuse the same window.
        ''' </summary>
        Private Shared _editorWindow As MovementEditorWindow

        Private _isReadOnly As Boolean

        Public Sub New(ByVal isReadOnly As Boolean)
            _isReadOnly = isReadOnly
        End Sub

        Public Overrides Sub Execute(parameter As Object)
            If (CanExecute(parameter) = True) Then

                If (_editorWindow Is Nothing) Then
                    CreateNewMovementEditorWindow()
                End If
                ' A closed or hidden window is never shown again; a fresh one replaces it.
                If (Not _editorWindow.IsVisible) Then CreateNewMovementEditorWindow()

                Dim vm As BaseGoableEditorVM = (DirectCast(parameter, BaseGoableVM)).GetEditorVM
                ' A view model without an editor has said so and gives Nothing; no editor is shown.
                If vm Is Nothing Then Return
                _editorWindow.Content = vm
                vm.DisplayTimeUnits = ShouldDisplayTimeUnits()
                _editorWindow.Show()

            End If
        End Sub

        Public Overrides Function CanExecute(parameter As Object) As Boolean
            ' Read-only instances stay disabled for every parameter.
            If _isReadOnly Then Return False

            ' Only allow editing of these items if something is selected
            Return TypeOf (parameter) Is ViewModels.BaseGoableVM

        End Function

        Private Sub CreateNewMovementEditorWindow()
            'we're going to close any other editors that are open and open a new one here, so it's re-positioned or whatever
            CloseMovementEditorIfOpen()

            _editorWindow = New MovementEditorWindow

            Try
                ' The key is created when it does not exist yet, so the reads below always have a
                ' key to query.
                Dim rkStartup As RegistryKey = Registry.CurrentUser.OpenSubKey(SpikemarkCore.Authorization.REGISTRY_PATH, True)
                If rkStartup Is Nothing Then
                    rkStartup = Registry.CurrentUser.CreateSubKey(SpikemarkCore.Authorization.REGISTRY_PATH, True)
                End If
                Dim regValueTop As Object = rkStartup.GetValue(SpikemarkCore.Authorization.MOVE_EDITOR_TOP)
                Dim regValueLeft As Object = rkStartup.GetValue(SpikemarkCore.Authorization.MOVE_EDITOR_LEFT)
                Dim regValueWidth As Object = rkStartup.GetValue(SpikemarkCore.Authorization.MOVE_EDITOR_WIDTH)
                Dim regValueHeight As Object = rkStartup.GetValue(SpikemarkCore.Authorization.MOVE_EDITOR_HEIGHT)
                rkStartup.Close()
                ' The position is restored only when both top and left are stored; width and
                ' height are handled on their own below.
                If regValueTop IsNot Nothing And regValueLeft IsNot Nothing Then

                    Dim desktopWorkingArea As System.Windows.Rect = System.Windows.SystemParameters.WorkArea

                    Dim lastTop As Double = Double.Parse(regValueTop.ToString())
                    Dim lastLeft As Double = Double.Parse(regValueLeft.ToString())

                    ' Clamping keeps the window inside the work area. With a work area from 0 to
                    ' 1040, a height of 600 and a stored top of 900, Min gives 440 and Max keeps
                    ' 440, so the whole window stays visible; a stored top of -50 becomes 0.
                    _editorWindow.Top = Math.Max(desktopWorkingArea.Top, Math.Min(lastTop, desktopWorkingArea.Bottom - _editorWindow.Height))
                    _editorWindow.Left = Math.Max(desktopWorkingArea.Left, Math.Min(lastLeft, desktopWorkingArea.Right - _editorWindow.Width))
                End If
                If regValueWidth IsNot Nothing And regValueHeight IsNot Nothing Then
                    ' Stored sizes below 100 are raised to 100, so a saved width of 40 opens at
                    ' 100.
                    _editorWindow.Width = Math.Max(100, Double.Parse(regValueWidth.ToString))
                    _editorWindow.Height = Math.Max(100, Double.Parse(regValueHeight.ToString))
                End If
            Catch ex As Exception

            End Try
            ' In WPF, an owned window stays above its owner and is minimized along with it.
            _editorWindow.Owner = Application.Current.MainWindow

        End Sub

        Private Function ShouldDisplayTimeUnits() As Boolean 'get from settings
            Try
                Dim rkStartup As RegistryKey = Registry.CurrentUser.OpenSubKey(SpikemarkCore.Authorization.REGISTRY_PATH, True)
                If rkStartup Is Nothing Then
                    rkStartup = Registry.CurrentUser.CreateSubKey(SpikemarkCore.Authorization.REGISTRY_PATH, True)
                End If
                Dim regValueDisplayTimeUnits As Object = rkStartup.GetValue(SpikemarkCore.Authorization.SHOULD_DISPLAY_TIME_UNITS)
                rkStartup.Close()

                ' A missing value means units are not shown.
                If regValueDisplayTimeUnits Is Nothing Then
                    Return False
                End If
                Return CType(regValueDisplayTimeUnits, Boolean)
            Catch ex As Exception

            End Try
            ' Reached only when reading or converting the setting threw.
            Return False
        End Function

        Private Sub CloseMovementEditorIfOpen()
            ' Closes every open MovementEditorWindow, not only the shared one.
            Dim movementEditor As IEnumerable(Of MovementEditorWindow) = Application.Current.Windows.OfType(Of MovementEditorWindow)
            For Each window As MovementEditorWindow In movementEditor
                If (window IsNot Nothing) Then window.Close()
            Next
        End Sub

    End Class

End Namespace
