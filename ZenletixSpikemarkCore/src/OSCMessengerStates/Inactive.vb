' Disabled state. Its only override leaves for Idle when the stagehand is made active, so load,
' run and stop calls do nothing here.
Namespace OSCMessengerStates
    Public Class Inactive
        Inherits OSCMessengerState

        Public Sub New(hand As OSCStagehand)
            MyBase.New(hand)
        End Sub

        Public Overrides Sub SetActive()
            SetMessengerState(OSCMessengerState.StateEnum.Idle)
        End Sub

        Public Overrides ReadOnly Property StateName As String
            Get
                Return "Inactive"
            End Get
        End Property

        Public Overrides Function ToString() As String
            Return "Inactive"
        End Function
    End Class
End Namespace
