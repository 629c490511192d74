' Friend delegate that maps an array of request parts to a response string.
Namespace ShowstopperNet
    Friend Delegate Function OpcodeHandler(ByVal requestList() As String) As String
End Namespace
