' Turns jog button, paddle and position inputs into jog requests and tracks the jog status along
' with a set of registered handlers. Each handler implements the nested IJogHandler, which points
' back to its module and receives start, end, speed and position requests as well as jog manager
' changes.
Namespace Jogging
    Public Interface IJogModule

        Property JogManagerProvider() As IJogManagerProvider

        ReadOnly Property JogStatus As JogStatusInfo

        ''' <summary>
        ''' Because this is a HashSet, it holds each handler instance at most once.
        ''' </summary>
        ReadOnly Property JogHandlers As HashSet(Of IJogHandler)

        Sub JogButtonDown()

        Sub JogButtonUp()

        Function JogPaddleChange(ByVal newSpeed As Integer) As Integer

        Function JogPositionChange(ByVal position As Double) As String

        Function JogPositionChange(ByVal coursePosition As String, ByVal finePosition As String) As String

        Sub AddJogHandler(ByVal handler As IJogHandler)

        Sub RemoveJogHandler(ByVal handler As IJogHandler)

        Interface IJogHandler

            Property JogModule As IJogModule

            Sub HandleStartJoggingRequest()

            Sub HandleEndJoggingRequest()

            Sub HandleJogSpeedChangeRequest(ByVal newSpeed As Integer)

            Sub HandleJogPositionChangeRequest(ByVal courseIncrement As String, ByVal fineIncrement As String)

            Sub HandleJogManagerChange()

        End Interface

    End Interface
End Namespace
