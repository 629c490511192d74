' Wraps an OSC Message as a spike, so that a movement can carry the message as its position. Text
' set through MessageString is parsed into a new Message, and that Message replaces OSCMessage.
' OSCMessage can also be set directly, and doing so leaves MessageString unchanged.
Imports Zenletix.SpikemarkCore.OpenSoundControl

Public Class OSCMessageSpike
    Inherits Zenletix.SpikemarkCore.Spikes.Spike

    Public Sub New()
        Me.New(New Message("/"))
    End Sub

    Public Sub New(msg As Message)
        Me.New("", msg)
    End Sub

    ''' <summary>
    ''' Every constructor ends here: the base spike is built anonymous with value 0, and the ID is
    ''' then replaced by a fresh Guid.
    ''' </summary>
    Public Sub New(ByVal name As String, ByVal msg As Message)
        MyBase.New(name, 0)
        _oscMessage = msg
        _id = Guid.NewGuid
    End Sub

    Private _messageString As String
    Public Overridable Property MessageString As String
        Get
            Return _messageString
        End Get
        Set(value As String)
            If value <> _messageString Then
                _messageString = value
                ' A new Message is parsed each time, so the old OSCMessage object is replaced
                ' rather than edited.
                Dim msg As New Message("/")
                msg.ParseString(MessageString)
                OSCMessage = msg
                NotifyPropertyChanged("MessageString")
            End If
        End Set
    End Property         'Need this to parse, display, and save to a json

    Private _oscMessage As Message
    Public Overridable Property OSCMessage As Message
        Get
            Return _oscMessage
        End Get
        Set(value As Message)
            ' The comparison uses Message's own equality operator, so an equal message raises no
            ' notification.
            If Not (value = _oscMessage) Then
                _oscMessage = value
                NotifyPropertyChanged("OSCMessage")
            End If
        End Set
    End Property


    Public Overrides Function ToString() As String
        Return "Spike Name: " & Name & " Message: " & Me.OSCMessage.ToString

    End Function

End Class
