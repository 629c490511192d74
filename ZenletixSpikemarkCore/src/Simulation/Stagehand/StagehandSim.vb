' Base for simulated devices that receive request strings and report responses through the
' RequestProcessed event. GenerateResponse builds the shared reply format, opcode then value then
' a semicolon. For example, ("5", 12) becomes "5,12;".
Namespace Simulation.Stagehand
Public MustInherit Class StagehandSim
    Public Event RequestProcessed(sender As Object, response As String)

    'Each type of request handled in a different way no matter what interface is used
    Public MustOverride Sub ProcessRequest(request As String)

    Public Sub New()
    End Sub

    Protected Sub NotifyRequestProcessed(response As String)
        RaiseEvent RequestProcessed(Me, response)
    End Sub

    Public Shared Function GenerateResponse(opcode As String, returnValue As Integer) As String
        Return GenerateResponse(opcode, returnValue.ToString())
    End Function

    Public Shared Function GenerateResponse(opcode As String, returnValue As String) As String
        Return String.Format("{0},{1};", opcode, returnValue)
    End Function

    Public MustOverride Sub Update(newTick As Integer)

    ''' <summary>
    ''' Takes the comma-split fields of a request, with the opcode first, and returns the complete
    ''' response string.
    ''' </summary>
    Public Delegate Function RequestProcessor(commands As String()) As String

End Class

End Namespace
