Imports System.Collections.ObjectModel
Imports ZENLETIX.Logging

''' <summary>
''' This represents all the active motors and watches their connection to the system.
''' If any motor loses connection to the system by not reporting back fast enough
''' the system will kill the motion. Then re-initialize the connection
''' </summary>
''' <remarks></remarks>
Public Class Switchboard

    ''' <summary>
    ''' Raised on every non-OK reply and every watchdog trip, so handlers can see it many times for
    ''' one fault. Raising it does not stop the timer or the watchdogs.
    ''' </summary>
    Public Event GroupFault As EventHandler

    Private _Connection As SwitchboardConnection
    Public ReadOnly Property Connection As SwitchboardConnection
        Get
            Return _Connection
        End Get
    End Property

    ' current list of active motors (starts as all, then gets pruned
    Private ReadOnly _motors As New ObservableCollection(Of Motor)

    ' dictionary of watchdog objects for each motor
    Private _watchdogs As Dictionary(Of Motor, Watchdog)

    ' the timer that will send the GroupMessage to each device
    Private _sendMessagesTimer As Threading.Timer

    Private _isActive As Boolean

    ' how often do we send the message to the motors?
    Public Const SEND_MESSAGES_INTERVAL As Integer = 30 ' mS

    Public Property IsActive As Boolean
        Get
            Return _isActive
        End Get
        Protected Set(ByVal value As Boolean)
            _isActive = value
        End Set
    End Property

    ''' <summary>
    ''' the actual message that will be sent to the motors
    ''' Changes as events happen elsewhere (faults, nobody responding)
    ''' Use the Get and Set as these are thread safe
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private _groupMessage As String

    Private Shared ReadOnly OkMessage As String = $"{MotorOpcodes.MOTION_GROUP_STATUS},1,0"
    Private Shared ReadOnly NotOkMessage As String = $"{MotorOpcodes.MOTION_GROUP_STATUS},1,1"
    Private Shared ReadOnly GroupNotOkMessage As String = $"{MotorOpcodes.MOTION_GROUP_STATUS},1,2"
    Private _grpMsgLock As New Object
    Private Property GroupMessage As String
        Get
            Return _groupMessage
        End Get
        Set(ByVal value As String)
            SyncLock _grpMsgLock
                ' can set to notOK from OK, but not OK back to OK (only Nobody)
                If _groupMessage <> OkMessage Then Return
                _groupMessage = value
            End SyncLock
        End Set
    End Property

    ''' <summary>
    ''' Create the Switchboard with all the current motors
    ''' </summary>
    ''' <param name="motors"></param>
    ''' <remarks></remarks>
    Public Sub New(ByVal motors As ObservableCollection(Of Motor))
        Me.New(motors, New UdpSwitchboardConnection)
    End Sub

    Public Sub New(motors As ObservableCollection(Of Motor),
                   connection As SwitchboardConnection,
                   Optional fastTimeoutMS As Integer = 300,
                   Optional slowTimeoutMS As Integer = 1000)

        'Copy only active motors
        For Each motor As Motor In motors
            If motor.Active Then
                _motors.Add(motor)
            End If
        Next

        ' Assigned directly because the setter only writes while the current value is OkMessage,
        ' so it would keep the initial Nothing. It must be set before InitWatchdogs and the timer
        ' send it.
        _groupMessage = OkMessage

        For Each motor As Motor In _motors
            motor.EnableGroupMotion()
        Next

        Me._Connection = connection
        Me.Connection.SetMotors(_motors.ToList)
        ' The handler is attached before ListenAsync so replies received once listening starts
        ' reach ResponseReceived.
        AddHandler Me.Connection.MotorResponseReceived, AddressOf Me.ResponseReceived

        Me.Connection.ListenAsync()

        _watchdogs = New Dictionary(Of Motor, Watchdog)

        'initialize the watchdogs
        InitWatchdogs(fastTimeoutMS, slowTimeoutMS)

        IsActive = True

        ' Created last, after the watchdogs and IsActive. A due time of 0 sends at once, then
        ' every 30 ms on a thread-pool thread. With the default 300 ms fast timeout that is about
        ' ten sends per window.
        _sendMessagesTimer = New Threading.Timer(
            New Threading.TimerCallback(AddressOf SendMessages), Nothing, 0, SEND_MESSAGES_INTERVAL)

    End Sub

    ''' <summary>
    ''' Establish watchdog for each motor
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub InitWatchdogs(fastTimeoutMS As Integer, slowTimeoutMS As Integer)
        For Each motor As Motor In _motors
            ' Avoids a second watchdog and handler for a motor already present. The timer is still
            ' restarted either way.
            If Not _watchdogs.ContainsKey(motor) Then
                _watchdogs.Add(motor, New Watchdog(motor, fastTimeoutMS, slowTimeoutMS))
                AddHandler _watchdogs(motor).WatchdogTimeout, AddressOf WatchdogTripped
            End If
            _watchdogs(motor).StartTimer()
            Me.Connection.SendGroupMessageAsync(GroupMessage, motor)
        Next
    End Sub

    ''' <summary>
    ''' A hard fault has occurred. Disable everything and take down connections
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub Kill()
        ActivityLog.LogInfo(Me, "Killing group motion")
        ' Watchdogs are stopped so they cannot trip after shutdown. The send timer is stopped
        ' before the connection is closed.
        For Each motor As Motor In _motors
            motor.DisableGroupMotion()
            _watchdogs(motor).StopTimer()
        Next
        StopSendMessagesTimer()
        Me.Connection.Close()
        IsActive = False
    End Sub

    ''' <summary>
    ''' One of the watchdogs has tripped because that motor did not respond
    ''' in time. This is a total fault. Kill everything
    ''' </summary>
    ''' <param name="sender">watchdog object</param>
    ''' <param name="motor">motor that timed out</param>
    ''' <remarks></remarks>
    Public Sub WatchdogTripped(ByVal sender As Watchdog, ByVal motor As Motor)
        ActivityLog.LogInfo(Me, $"{motor.ToString()} Timed Out")
        ' Latches NotOk so the periodic sends keep reporting the fault. This method does not call
        ' Kill.
        GroupMessage = NotOkMessage
        For Each nextMotor As Motor In _motors
            Me.Connection.SendGroupMessageAsync(GroupMessage, nextMotor)
        Next
        motor.GroupStatus = MotorEnums.GroupStatuses.MotorTimedOut
        RaiseSwitchboardFault()
    End Sub

    ''' <summary>
    ''' Return the watchdog object whose configuration and timer start we control
    ''' This can be used to alter various intervals and the mode of operation
    ''' </summary>
    ''' <param name="motor"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetWatchdogForMotor(ByVal motor As Motor) As Watchdog

        If _watchdogs.ContainsKey(motor) Then
            Return _watchdogs(motor)
        End If

        ' Motors that were inactive at construction have no watchdog.
        Return Nothing

    End Function

    ''' <summary>
    ''' Normally we just send out 'motors are good' message.
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub SendMessages(state As Object)
        For Each motor As Motor In _motors
            Me.Connection.SendGroupMessageAsync(GroupMessage, motor)
        Next
    End Sub

    ''' <summary>
    ''' When we get a reply from the motor check it. If ok kick
    ''' the watchdog and try again. If it's not OK then send out a stop
    ''' notification to all cards and wait for them to respond 'please don't hurt me'
    ''' </summary>
    ''' <param name="sender">the connection object</param>
    ''' <param name="motor">the motor we just heard from</param>
    ''' <param name="response">the actual response string</param>
    ''' <remarks></remarks>
    Private Sub ResponseReceived(ByVal sender As Object, ByVal motor As Motor, ByVal response As String)
        ' Only an exact, case-sensitive match of OkMessage counts as healthy and kicks the
        ' watchdog. Any other reply is a fault. Setting OkMessage here changes nothing once a
        ' fault is latched.
        If response.Equals(OkMessage) Then
            GroupMessage = OkMessage
            _watchdogs(motor).Kick()
        Else
            GroupMessage = NotOkMessage
            RaiseSwitchboardFault()
        End If
    End Sub

    ''' <summary>
    ''' Notify all that the switchboard has faulted. will unequivocally send
    ''' a NotOk message to each motor and raise a GroupFault
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub RaiseSwitchboardFault()

        For Each motor As Motor In _motors
            ' Sends NotOkMessage directly rather than GroupMessage, so the stop goes out whatever
            ' the latched state.
            Me.Connection.SendGroupMessageAsync(NotOkMessage, motor)
        Next

        ' The sender is the string "groupFault", not this Switchboard.
        RaiseEvent GroupFault("groupFault", New EventArgs)
    End Sub

    Private Sub StopSendMessagesTimer()
        If Not Me._sendMessagesTimer Is Nothing Then
            Try
                ' Disables further callbacks before disposing. Exceptions are ignored so Kill
                ' still goes on to close the connection.
                Me._sendMessagesTimer.Change(Threading.Timeout.Infinite, Threading.Timeout.Infinite)
                Me._sendMessagesTimer.Dispose()
            Catch ex As Exception

            End Try
        End If
    End Sub

    Public Overrides Function ToString() As String
        Return $"Switchboard for {_motors.Count} motors"
    End Function

End Class
