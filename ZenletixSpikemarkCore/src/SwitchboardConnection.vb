''' <summary>
''' Abstract base whose subclasses implement sending, listening, closing and motor assignment, then
''' call the protected helpers so that MessageSent and MotorResponseReceived fire with this
''' connection as sender.
''' </summary>
Public MustInherit Class SwitchboardConnection

    Public MustOverride Sub SendGroupMessage(groupMessage As String, motor As Motor)

    Public MustOverride Sub SendGroupMessageAsync(groupMessage As String, motor As Motor)

    Public MustOverride Sub ListenAsync()

    Public MustOverride Sub Close()

    Public MustOverride Sub SetMotors(motors As Generic.List(Of Motor))

    Public Event MotorResponseReceived(sender As Object, motor As Motor, response As String)

    Public Event MessageSent(sender As Object, motor As Motor)

    ''' <summary>
    ''' Visual Basic lets only the declaring class use RaiseEvent, so derived connections raise
    ''' events through these helpers.
    ''' </summary>
    Protected Sub OnMessageSent(motor As Motor)
        RaiseEvent MessageSent(Me, motor)
    End Sub

    Protected Sub OnMotorResponseReceived(motor As Motor, response As String)
        RaiseEvent MotorResponseReceived(Me, motor, response)
    End Sub

End Class
