Imports Zenletix.SpikemarkCore

Namespace Commands
''' <summary>
''' Exits as ExitCommand does, with the same save prompts, and starts the program again once
''' everything is disconnected.
''' </summary>
Public Class ExitWithRestartCommand
    Inherits ExitCommand

    Public Sub New(ByVal show As SpikemarkCore.Show, ByVal stagehandSource As ZENLETIX.DataStructures.UniqueObservableList(Of ViewModels.Stagehands.StagehandVM))
        MyBase.New(show, stagehandSource)
    End Sub

    ''' <summary>
    ''' The new process is started after WrapUp, so it finds the connections released.
    ''' </summary>
    Protected Overrides Sub GracefulShutdown()
        WrapUp()
        Process.Start(System.Reflection.Assembly.GetEntryAssembly().Location)
        My.Application.Shutdown()
    End Sub

    Public Overrides Function ToString() As String
        Return "Exit With Restart Command"
    End Function

End Class
End Namespace
