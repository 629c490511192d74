' Carries an action's success flag and encodes the result as a string.
Namespace InputTriggers.Actions.Responses
    Public Interface IActionResponseMessage

        Property Success As Boolean

        Function EncodeMessage() As String

    End Interface
End Namespace
