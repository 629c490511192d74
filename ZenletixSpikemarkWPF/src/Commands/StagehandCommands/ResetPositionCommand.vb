' Opens a modal dialog to reset the position of the motor behind the selected stagehand. It
' overrides the base selection handler so that it follows that motor and subscribes to the motor's
' own property changes. When simulation or connection state changes, it re-raises
' CanExecuteChanged. Execution carries an authorization attribute naming the Reset Position
' permission.
Imports Zenletix.SpikemarkCore
Imports Zenletix.SpikemarkCore.Auth.Aspects
Imports Zenletix.SpikemarkWPF.Windows
Imports ZENLETIX.Logging
Imports System.ComponentModel
Imports System.Windows

Namespace Commands.StagehandCommands
Public Class ResetPositionCommand
    Inherits BaseMotorCommand

    Private _Name As String = "Reset Position"

    Sub New(ByVal selectionManager As ViewModels.IStagehandSelectionManager)
        MyBase.New(selectionManager)
    End Sub


    Protected Overrides Sub SingleStagehandSelectionChanged(ByVal sender As Object, ByVal e As System.ComponentModel.PropertyChangedEventArgs)
        ' The previous motor is unsubscribed before being replaced, so its later events stop
        ' re-querying this command.
        If Me.SelectedMotor IsNot Nothing Then RemoveHandler DirectCast(Me.SelectedMotor, BaseComponent).PropertyChanged, AddressOf MotorPropertyChanged
        If SelectionManager.SelectedStagehand Is Nothing Then
            Me.SelectedMotor = Nothing
        Else
            ' TryCast yields Nothing when the selected stagehand is not a Motor, so no motor is
            ' tracked.
            Me.SelectedMotor = TryCast(SelectionManager.SelectedStagehand.BackingStagehand, Motor)
        End If
        If Me.SelectedMotor IsNot Nothing Then AddHandler DirectCast(Me.SelectedMotor, BaseComponent).PropertyChanged, AddressOf MotorPropertyChanged

        RaiseCanExecuteChanged(Nothing, Nothing)
    End Sub

    Private Sub MotorPropertyChanged(ByVal sender As Object, ByVal e As PropertyChangedEventArgs)
        ' Or evaluates both comparisons, and either property name triggers a re-query of
        ' SecureCanExecute.
        If e.PropertyName = "IsSimulating" Or e.PropertyName = "StagehandConnectionStateChanged" Then RaiseCanExecuteChanged(Nothing, Nothing)
    End Sub

    Protected Overrides ReadOnly Property Name As String
        Get
            Return _Name
        End Get
    End Property

    Protected Overrides Function SecureCanExecute(parameter As Object) As Boolean
        ' Enabled only while the motor is connected.
        Return SelectedMotor.Connection.Status = ConnectionState.Connected
    End Function


    <AuthorizationAspect(PermissionName:="Reset Position")>
    Protected Overrides Sub SecureExecute(parameter As Object)
        ActivityLog.LogInfo("Reset Position Command", "Execute")
        Dim dlg As New ResetPositionDialog(Me.SelectedMotor)
        ' Setting Owner ties the dialog to the main window, and ShowDialog blocks until the dialog
        ' closes.
        dlg.Owner = Application.Current.MainWindow
        dlg.ShowDialog()
    End Sub

End Class
End Namespace
