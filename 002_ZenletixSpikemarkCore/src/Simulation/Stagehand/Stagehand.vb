Namespace Simulation.Stagehand
Public MustInherit Class Stagehand

    Public Event RequestProcessed(ByVal sender As Object, ByVal response As String)

    Public MustOverride Sub ProcessRequest(ByVal request As String)

    Protected Sub NotifyRequestProcessed(ByVal response As String)
        RaiseEvent RequestProcessed(Me, response)
    End Sub

    ''' <summary>
    ''' Handlers get the whole request split on commas, so commands(0) is the opcode itself, and
    ''' they return the response text.
    ''' </summary>
    Public Delegate Function RequestProcessor(ByVal commands As String()) As String
End Class
End Namespace
