' Resets the peak position error on the motor held by the inherited motor command. The command
' ignores its parameter and reports itself executable unconditionally. The action is logged before
' the motor is called.
Imports Zenletix.SpikemarkCore
Imports Zenletix.SpikemarkWPF.ViewModels
Imports ZENLETIX.Logging

Namespace Commands.StagehandCommands
Public Class ResetPeakPositionErrorCommand
    Inherits BaseMotorCommand

    Private _Name As String = "Reset Peak Position Error"

    Sub New(ByVal selectionManager As IStagehandSelectionManager)
        MyBase.New(selectionManager)
    End Sub

    Protected Overrides ReadOnly Property Name As String
        Get
            Return _Name
        End Get
    End Property


    Protected Overrides Function SecureCanExecute(parameter As Object) As Boolean
        Return True
    End Function


    Protected Overrides Sub SecureExecute(parameter As Object)
        ActivityLog.LogInfo(Me, "Execute")
        ' SelectedMotor comes from the base class, which keeps it in step with the selection
        ' manager.
        Me.SelectedMotor.Position.ResetPeakPositionError()
    End Sub


    Public Overrides Function ToString() As String
        Return "Reset peak position error"
    End Function


End Class
End Namespace
