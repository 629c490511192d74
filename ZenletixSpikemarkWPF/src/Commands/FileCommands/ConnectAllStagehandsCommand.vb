Imports System.Windows.Input
Imports Zenletix.SpikemarkCore
Imports ZENLETIX.Logging

Namespace Commands.FileCommands
    ''' <summary>
    ''' Connects every stagehand of the show; a group's connection connects its motors. While it
    ''' runs, Stagehands.IsConnectingToAll is True, which holds off New, Open and New From Show.
    ''' </summary>
    Public Class ConnectAllStagehandsCommand : Implements ICommand

        Public Event CanExecuteChanged(sender As Object, e As EventArgs) Implements ICommand.CanExecuteChanged

        Public Function CanExecute(parameter As Object) As Boolean Implements ICommand.CanExecute
            Return Not Show.Instance.Stagehands.IsConnectingToAll
        End Function

        Public Sub Execute(parameter As Object) Implements ICommand.Execute
            ActivityLog.LogInfo(Me, "Executed")
            Dim stagehands = Show.Instance.Stagehands
            stagehands.IsConnectingToAll = True
            Try
                For Each stagehand In stagehands.ToList()
                    stagehand.Connection.Connect()
                Next
            Finally
                stagehands.IsConnectingToAll = False
            End Try
        End Sub

        Public Overrides Function ToString() As String
            Return "Connect All Stagehands Command"
        End Function
    End Class
End Namespace
