''' <summary>
''' Spike that carries a text message. It is built with the given name, which is empty by default,
''' and 0 is passed to the base Spike. The Message setter exits early when the new text equals the
''' current one, so "Message" notifications fire only on real changes.
''' </summary>
Public Class MessengerSpike
    Inherits Spikes.Spike
    Public Sub New()
        Me.New("")
    End Sub
    Public Sub New(message As String)
        Me.New("", message)
    End Sub
    Public Sub New(name As String, message As String)
        MyBase.New(name, 0)
        _message = message
        _guid = Guid.NewGuid
    End Sub

    Public Overridable Property Message As String
        Get
            Return _message
        End Get
        Set(value As String)
            If value = _message Then Exit Property
            _message = value
            NotifyPropertyChanged("Message")
        End Set
    End Property
    Private _message As String
    Private _guid As Guid

    Public Overrides Function ToString() As String
        Return "Spike Name: " + Name + " Message: " + Message
    End Function

End Class
