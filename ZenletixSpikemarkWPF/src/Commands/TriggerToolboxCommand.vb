' Shows one TriggerToolboxWindow, owned by the main window and shared by every instance of the
' command. Execute creates a fresh window when none exists or the current one is not visible, then
' shows it. A window that is already visible is simply shown again.
Namespace Commands
    Public Class TriggerToolboxCommand
        Inherits BaseCommand

#Region "Private Members"

        ''' <summary>
        ''' This field is Shared, so all instances of the command reuse the same window.
        ''' </summary>
        Private Shared _linkToolboxWindow As TriggerToolboxWindow
#End Region

#Region "Constructor"
        ''' <summary>
        ''' Initializes a new instance of the <see cref = "TriggerToolboxCommand" /> class.
        ''' </summary>
        Public Sub New()
        End Sub
#End Region

#Region "Overrides"
        Public Overrides Sub Execute(ByVal param As Object)
            ' A closed WPF window cannot be shown again, and a closed window reports IsVisible as
            ' False. In that case a new window replaces it.
            If _linkToolboxWindow Is Nothing OrElse _linkToolboxWindow.IsVisible = False Then
                CreateNewTriggerToolboxWindow()
            End If

            _linkToolboxWindow.Show()
        End Sub


        Public Overrides Function CanExecute(ByVal parameter As Object) As Boolean
            Return True
        End Function

#End Region

#Region "Private Methods"
        Private Sub CreateNewTriggerToolboxWindow()
            _linkToolboxWindow = New TriggerToolboxWindow()
            ' Setting Owner keeps the toolbox above the main window and minimizes it along with
            ' the main window.
            _linkToolboxWindow.Owner = Application.Current.MainWindow
        End Sub
#End Region
    End Class
End Namespace
