Imports Zenletix.SpikemarkCore.ShowControlOutput

Namespace UDPShowControl
    ''' <summary>
    ''' Sends a motor's position and speed as text each update, using a token pattern.
    ''' </summary>
    Public Class MotorPositionUDPOutput
        Inherits BaseMotorCommunicationOutput
        Implements IUDPOutput

        Sub New(motor As Stagehand)
            MyBase.New(motor)

            ' Assigned to the field, so no change notification is raised during construction.
            _outputPattern = "{name} - {position}:{speed}"
        End Sub

        Protected _lastUpdateMS As Integer
        Protected _updateRateMS As Integer

        Dim _outputPattern As String
        Public Property OutputPattern As String Implements IUDPOutput.OutputPattern
            Get
                Return _outputPattern
            End Get
            Set(value As String)
                If Not value = _outputPattern Then
                    _outputPattern = value
                    NotifyPropertyChanged("OutputPattern")
                End If
            End Set
        End Property

        ''' <summary>
        ''' Sends nothing without a connection, a motor, or while inactive.
        ''' </summary>
        Public Overrides Sub Update(tickMs As Integer)
            If ShowControlConnection Is Nothing OrElse _motor Is Nothing OrElse Not IsActive Then
                Exit Sub
            End If

            SendOutputMessage(GenerateOutputString(tickMs))
        End Sub

        'ti_error will be denigrated and then deprecated. Since it makes no sense in the world of Spikemark Core models, we are 
        ' providing the 'error' property that is simply motorPosition - desired position. In narrow circumstances this makes
        ' sense in currently deployed shows. 
        Protected Overridable Function GenerateOutputString(tickMs As Integer) As String
            ' There are two options here. We can output the desired position (normally) or the actual
            ' position if the motor is presumed to be moving, which is a keep-our-fingers-crossed guess
            Dim position, speed As Double
            ' While running, the per-tick freshest values are used. When stopped, the stored
            ' values are used.
            If _motor.IsRunning Then
                position = GetFreshestMotorPositionValue(tickMs)
                speed = GetFreshestMotorSpeedValue(tickMs)
            Else
                position = _motor.Position.Value
                speed = _motor.Speed.Value
            End If

            ' Must run on every generated message, since subclasses read _updateRateMS after this
            ' call.
            _updateRateMS = tickMs - _lastUpdateMS
            _lastUpdateMS = tickMs

            ' When stopped, position equals actualPosition, so {error} is 0. For example, running
            ' at 12.5 with a stored 12.0 gives 0.5. Token matching is case-sensitive, so only
            ' lowercase tokens such as {nl} are replaced.
            Dim actualPosition As Double = _motor.Position.Value
            ' {cr}, {lf}, {NL}, {TAB} Return, Linefeed, Newline, Tab
            Return OutputPattern. _
                        Replace("{name}", OutputName). _
                        Replace("{position}", position). _
                        Replace("{actual_position}", actualPosition). _
                        Replace("{desired_position}", _motor.Position.DesiredPosition). _
                        Replace("{speed}", speed). _
                        Replace("{actual_speed}", _motor.Speed.Value). _
                        Replace("{desired_speed}", _motor.Speed.DesiredSpeed). _
                        Replace("{error}", position - actualPosition). _
                        Replace("{ti_error}", _motor.Position.PositionError). _
                        Replace("{cr}", vbCr). _
                        Replace("{lf}", vbLf). _
                        Replace("{nl}", vbNewLine). _
                        Replace("{tab}", vbTab)
        End Function
    End Class
End Namespace
