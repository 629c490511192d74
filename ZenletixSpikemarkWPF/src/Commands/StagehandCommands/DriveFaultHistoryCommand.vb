' Command that shows a modal fault-history dialog for the selected motor and logs the action once
' the dialog closes.
Imports ZENLETIX.Logging

Namespace Commands.StagehandCommands
    Public Class DriveFaultHistoryCommand : Inherits BaseMotorCommand

        ''' <summary>
        ''' Returned by the Name override.
        ''' </summary>
        Private _Name As String = "Drive Fault History"
        Public Sub New(ByVal selectionManager As ViewModels.IStagehandSelectionManager)
            MyBase.New(selectionManager)
        End Sub

        Protected Overrides ReadOnly Property Name As String
            Get
                Return _Name
            End Get
        End Property

        Protected Overrides Function SecureCanExecute(ByVal parameter As Object) As Boolean
            ' Availability does not depend on selection or connection state here.
            Return True
        End Function

        Protected Overrides Sub SecureExecute(ByVal parameter As Object)
            ' The dialog is built around the motor selected at the moment of execution.
            Dim dialog As HistoryFaultsDialog = New HistoryFaultsDialog(Me.SelectedMotor)
            dialog.ShowDialog()
            ' Logged only after ShowDialog returns, so the entry marks a closed dialog.
            ActivityLog.LogInfo(Me, "Execute")
        End Sub

        Public Overrides Function ToString() As String
            Return "Drive Fault History Command"
        End Function
    End Class

End Namespace
