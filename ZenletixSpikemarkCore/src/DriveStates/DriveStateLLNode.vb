' A singly linked node holding one register address string and a link to the following node.
' ReadFaultHistory chains eight of them and walks the chain one register at a time.
Namespace DriveStates

    Public Class DriveStateLLNode
        Private _Register As String
        Private _Next_ As DriveStateLLNode
        Private _DriveProperty As String

        Public Sub New(ByVal r As String)
            _Register = r
        End Sub

        Public ReadOnly Property Register() As String
            Get
                Return _Register
            End Get
        End Property

        ''' <summary>
        ''' Nothing on the last node of a chain.
        ''' </summary>
        Public Property Next_() As DriveStateLLNode
            Get
                Return _Next_
            End Get
            Set(ByVal value As DriveStateLLNode)
                _Next_ = value
            End Set
        End Property

        Public Property DriveProperty() As String
            Get
                Return _DriveProperty
            End Get
            Set(ByVal value As String)
                _DriveProperty = value
            End Set
        End Property

    End Class

End Namespace
