' Opens a non-modal move-to-position dialog for a motor that belongs to a motor group. The command
' is enabled only when that group allows its child motors to move independently.
Imports System.Windows.Input
Imports Zenletix.SpikemarkWPF.ViewModels.Stagehands
Imports Zenletix.SpikemarkCore

Namespace Commands
Public Class MoveChildMotorToPositionCommand : Implements ICommand

#Region "ICommand implementation"
    Public Function CanExecute(ByVal parameter As Object) As Boolean Implements ICommand.CanExecute
        If Show.Instance.RunOnlyMode Then Return False

        ' The parameter is used late-bound as a list. An empty list disables the command, and only
        ' its first item is examined.
        If parameter.Count = 0 Then Return False

        Dim mtr As Motor = CType(parameter.Item(0), Motor)
        Dim grp = Show.Instance.Stagehands.GetGroupMotorFromChildMotor(mtr)
        ' A motor with no group is refused, as is one whose group does not allow independent child
        ' motion.
        If grp Is Nothing Then Return False
        Return grp.AllowIndependantGroupChildMotion
    End Function

    Public Sub Execute(ByVal parameter As Object) Implements ICommand.Execute
        Dim svm As StagehandVM = CType(parameter.Item(0), StagehandVM)

        Dim mvDialog As New MoveToPositionDialog(svm)
        mvDialog.Owner = Application.Current.MainWindow
        mvDialog.WindowStartupLocation = Windows.WindowStartupLocation.CenterOwner
        ' Show is used rather than ShowDialog, so Execute returns at once and the dialog stays
        ' open beside the main window that owns it.
        mvDialog.Show()
    End Sub

    Public Event CanExecuteChanged(ByVal sender As Object, ByVal e As EventArgs) Implements ICommand.CanExecuteChanged
#End Region

    Public Overrides Function ToString() As String
        Return "Move motor to position"
    End Function
End Class
End Namespace
