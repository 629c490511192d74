Imports Xunit
Imports Zenletix.SpikemarkCore.OpenSoundControl

Public Class OscMessageTests

    <Fact>
    Public Sub TextFormEncodesAndDecodesToTheSameMessage()
        Dim sent As New Message()
        sent.ParseString("/cue/go,3,1.5,name")

        Dim received As New Message(sent.EncodeMessage(), DateTime.Now)

        Assert.Equal("/cue/go", received.AddressString)
        Assert.Equal(3, received.NumberOfArguments)
        Assert.True(received = sent)
        Assert.Equal(3, received.Arguments(0).Data)
        Assert.Equal(1.5F, received.Arguments(1).Data)
        Assert.Equal("name", received.Arguments(2).Data.StripNull())
    End Sub

End Class
