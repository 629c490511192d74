' Serves the Consolette side of the Showstopper protocol. Each comma-separated request received on
' the server connection goes to HandleRequest, which feeds the watchdog, picks a handler from a
' table keyed by the first field, and returns that handler's reply. Handlers pass button and jog
' events to an optional listener, switch HTR on the playback manager, and build replies from the
' current jog manager and cue state. The jog manager is followed through its provider and is only
' replaced while it is not jogging. The constructor wires the connection, watchdog and handler
' table, and a watchdog timeout clears HTR and disconnects.
Imports Zenletix.SpikemarkCore.Jogging
Imports ZENLETIX.Logging

Namespace ShowstopperNet
''' This class handles the parsing of requests based on
''' the Show stopper Communications Protocol.
Public Class ShowstopperNet
    Inherits PersistableComponent

    ' Constructor for class Showstopper NET
    Sub New(ByVal cueSelectionManager As ICueSelectionManager, ByVal playbackManager As IPlaybackManager)
        ' With no provider given, jogging falls back to an EmptyJogManagerProvider, so JogManager
        ' is still set when no real jog source exists.
        MyClass.New(cueSelectionManager, New EmptyJogManagerProvider(), playbackManager)
    End Sub

    Sub New(ByVal cueSelectionManager As ICueSelectionManager, ByVal jogManagerProvider As IJogManagerProvider, ByVal playbackManager As IPlaybackManager)
        _cueSelectionManager = cueSelectionManager
        _playbackManager = playbackManager
        _jogManagerProvider = jogManagerProvider
        ' JogManager is assigned first; its setter subscribes to the manager's own
        ' PropertyChanged, and the provider subscription below keeps it following later provider
        ' changes.
        JogManager = _jogManagerProvider.JogManager
        AddHandler _jogManagerProvider.PropertyChanged, AddressOf HandleJogManagerChanged
        AddHandler _playbackManager.PropertyChanged, AddressOf HandlePlaybackManagerPropertyChanged
        ' The connection goes into the field directly rather than through the Connection property,
        ' so no Connection change notification fires during construction and the handler is
        ' attached by hand.
        _connection = New ShowstopperNetConnection
        AddHandler _connection.PropertyChanged, AddressOf ConnectionPropertyChanged

        ' Watchdog and opcode table must exist before any request is handled, since HandleRequest
        ' kicks the watchdog and looks up the table on every call.
        _watchDog = New ShowstopperNetWatchdog(Me, WATCHDOG_TIMEOUT)
        InitOpcodeHandlers()
    End Sub

    Public ReadOnly Property RunOnlyMode() As Boolean
        Get
            Return Show.Instance.RunOnlyMode
        End Get
    End Property

    Private Sub ConnectionPropertyChanged(ByVal sender As Object, ByVal e As System.ComponentModel.PropertyChangedEventArgs)
        ' Only Status changes matter: reaching Connected starts the watchdog, so timeouts are
        ' timed from a live link, and reaching Disconnected notifies the listener when one is set.
        If e.PropertyName = "Status" Then
            If _connection.Status = ConnectionState.Connected Then
                _watchDog.StartWatchdog()
            End If

            If _connection.Status = ConnectionState.Disconnected AndAlso (Listener IsNot Nothing) Then
                Listener.Disconnected(Me)
            End If

        End If
    End Sub

    '' Load persistent Showstopper Net data
    ''<param name="obj">ssn In object form</param>
    Sub LoadPersistentValues(ByVal obj As Object)

        ' obj is late-bound, so each field is looked up by name at run time and a missing member
        ' throws instead of defaulting; the address is applied before Connect so connecting uses
        ' the loaded address.
        If obj.address IsNot Nothing Then
            Connection.Address = CStr(obj.address)
        End If
        IsHTR = CBool(obj.htr)
        ' Reconnects only when the saved state says a connection was active; Connect also sets
        ' KeepConnected back to True.
        If CBool(obj.wasConnected) Then
            Connect()
        End If

    End Sub

    Private _jogManager As Jogging.IJogManager
    Dim _jogManagerProvider As IJogManagerProvider


    <Obsolete("This is being phased out into the JogModule implementation. Will be replaced with a single refernce to a JogModule.")>
    Public Property JogManagerProvider As IJogManagerProvider
        Get
            Return _jogManagerProvider
        End Get
        Set(value As IJogManagerProvider)
            ' value must not be Nothing, because its JogManager is read straight away; the old
            ' provider is unsubscribed first so its changes stop retargeting this instance.
            If value IsNot _jogManagerProvider Then
                If _jogManagerProvider IsNot Nothing Then
                    RemoveHandler _jogManagerProvider.PropertyChanged, AddressOf HandleJogManagerChanged
                End If
                _jogManagerProvider = value
                ' Goes through the JogManager setter, so the new manager is not taken while the
                ' current one is jogging.
                JogManager = _jogManagerProvider.JogManager
                AddHandler _jogManagerProvider.PropertyChanged, AddressOf HandleJogManagerChanged
            End If
        End Set
    End Property

    <Obsolete("This is being phased out into the JogModule implementation. Will be replaced with a single refernce to a JogModule.")>
    Public Property JogManager As Jogging.IJogManager
        Get
            Return _jogManager
        End Get
        Set(value As Jogging.IJogManager)
            If value IsNot _jogManager Then
                ' A manager that is mid-jog is never replaced: the new value is dropped here, and
                ' HandleJogManagerPropertyChanged re-reads the provider's manager once IsJogging
                ' turns False.
                If _jogManager Is Nothing OrElse Not _jogManager.IsJogging Then

                    If _jogManager IsNot Nothing Then
                        RemoveHandler _jogManager.PropertyChanged, AddressOf HandleJogManagerPropertyChanged
                    End If
                    ' The subscription moves with the reference, so only the active manager can
                    ' trigger the IsJogging follow-up.
                    _jogManager = value

                    If _jogManager IsNot Nothing Then
                        AddHandler _jogManager.PropertyChanged, AddressOf HandleJogManagerPropertyChanged
                    End If

                    'Hate sending this to views but binding on the JogManager Property to change UI elements requires it
                    NotifyPropertyChanged("JogManager")

                End If
            End If
        End Set
    End Property

    <Obsolete("This is being phased out into the JogModule implementation. Prefer to rely on the JogModule to handle JogManager changes.")>
    Private Sub HandleJogManagerChanged(ByVal sender As Object, ByVal e As ComponentModel.PropertyChangedEventArgs)

        If e.PropertyName = "JogManager" Then
            ' Runs when the provider announces a new manager; if the current one is jogging the
            ' setter ignores it until jogging ends.
            JogManager = _jogManagerProvider.JogManager
        End If
    End Sub

    <Obsolete("This is being phased out into the JogModule implementation. Prefer to rely on the JogModule to handle JogManager changes.")>
    Private Sub HandleJogManagerPropertyChanged(ByVal sender As Object, ByVal e As ComponentModel.PropertyChangedEventArgs)
        If e.PropertyName = "IsJogging" Then

            ' Completes a deferred swap: when jogging stops, the provider's manager is read again;
            ' if it is the same instance the setter does nothing.
            If JogManager.IsJogging = False Then
                JogManager = _jogManagerProvider.JogManager
            End If
        End If
    End Sub

    Private Sub HandlePlaybackManagerPropertyChanged(ByVal sender As Object, ByVal e As ComponentModel.PropertyChangedEventArgs)
        ' ShouldEnforceHTR is what IsHTR reads, so a change made directly on the playback manager
        ' is passed on as an IsHTR notification for bindings.
        If e.PropertyName = "ShouldEnforceHTR" Then
            NotifyPropertyChanged("IsHTR")
        End If

    End Sub


    '' Access to the Showstopper Net Request Listener
    Private _listener As IShowstopperNetListener
    Public Property Listener As IShowstopperNetListener
        Get
            Return _listener
        End Get
        Set(value As IShowstopperNetListener)
            ' Listener is optional; every handler checks it for Nothing before calling it, so
            ' requests are still answered when none is set.
            If value IsNot _listener Then
                _listener = value
            End If
        End Set
    End Property

    Private _playbackManager As IPlaybackManager
    Private _cueSelectionManager As ICueSelectionManager

    Public Property IsHTR() As Boolean
        Get
            Return _playbackManager.ShouldEnforceHTR
        End Get
        Set(value As Boolean)
            ' Writes only on a real change, and then marks the show dirty so the HTR setting is
            ' saved with it.
            If _playbackManager.ShouldEnforceHTR <> value Then
                _playbackManager.ShouldEnforceHTR = value
                Show.Instance.IsDirty = True
                NotifyPropertyChanged("IsHTR")
            End If
        End Set
    End Property

    '' Access to the Showstopper Net Connection
    Private _connection As IServerConnection
    Public Property Connection As IServerConnection
        Get
            Return _connection
        End Get
        Set(value As IServerConnection)
            If value IsNot _connection Then
                ' Unsubscribes from the old connection so its status changes no longer start the
                ' watchdog or report disconnects; Nothing is accepted and leaves no subscription.
                If _connection IsNot Nothing Then
                    RemoveHandler _connection.PropertyChanged, AddressOf ConnectionPropertyChanged
                End If
                _connection = value
                If _connection IsNot Nothing Then
                    AddHandler _connection.PropertyChanged, AddressOf ConnectionPropertyChanged
                End If

                NotifyPropertyChanged("Connection")
            End If
        End Set
    End Property

    Private Const WATCHDOG_TIMEOUT As Integer = 1000 '  Time in milliseconds
    'Time between received opcodes before a timeout occurs.

    Private _KeepConnected As Boolean

    ''' <summary>
    ''' Plain flag: Connect sets it True and Disconnect sets it False.
    ''' </summary>
    Public Property KeepConnected As Boolean
        Get
            Return _KeepConnected
        End Get
        Set(value As Boolean)
            _KeepConnected = value
        End Set
    End Property

    '' Takes the place of 'ScanForSSN' as we are no longer
    '' supporting multiple Showstoppers 
    Public Sub Connect()

        ' HandleRequest is handed over as the callback, so every request string received on this
        ' connection is answered by it; the connect is asynchronous, so logging and KeepConnected
        ' run before the link is up.
        _connection.ConnectAsync(AddressOf HandleRequest)
        ActivityLog.LogInfo(Me, $"Connecting to Showstopper 3 at {_connection.Address}")
        Me.KeepConnected = True

    End Sub

    Public Sub Disconnect()
        ActivityLog.LogInfo(Me, $"Disconnecting from Showstopper 3 at {_connection.Address}")
        Me.KeepConnected = False
        _connection.Disconnect()
    End Sub

    Dim _watchDog As ShowstopperNetWatchdog 'Watchdog to passively detect connection issues.

    '' Generates response strings to the Consolette.
    '' Returns Showstopper 3 Response message after processing request.
    Public Function HandleRequest(ByVal request As String) As String

        ' Example: "X,1,5" splits into three fields with "X" as the opcode; if "X" has no entry in
        ' the table the reply is "X,-1". The watchdog is kicked for every request, unknown opcodes
        ' included.
        Dim RequestOps() As String = request.Split(","c)
        Dim Return_string As String

        'Feed WatchDog
        Me._watchDog.Kick()

        'Check first available Opcode
        If RequestOps.Length < 1 Then
            'Tossed Malformed Request
            Return_string = String.Empty
        Else

            'First Value is always OpCode
            Dim Opcode As String = RequestOps(0)
            Try 'Try invoking the appropriate handler
                ' The dictionary indexer throws KeyNotFoundException for an unknown opcode, which
                ' becomes the -1 reply; exceptions raised inside a handler are not caught here and
                ' leave HandleRequest.
                Return_string = _opcodeHandlers(Opcode).Invoke(RequestOps)
            Catch ex As KeyNotFoundException
                'Unhandled opcode
                Return_string = String.Format("{0},-1", Opcode)
            End Try

        End If

        Return Return_string

    End Function
    Dim _opcodeHandlers As Dictionary(Of String, OpcodeHandler)

    Private Sub InitOpcodeHandlers()
        ' Each opcode maps to a handler that takes the split request fields and returns the whole
        ' reply; assignment by key means a repeated opcode constant keeps only the later handler.
        _opcodeHandlers = New Dictionary(Of String, OpcodeHandler)

        _opcodeHandlers(ShowstopperNetOpcodes.SHOWSTOPPER_INFO) = AddressOf HandleShowstopperInfoRequest
        _opcodeHandlers(ShowstopperNetOpcodes.START_JOGGING) = AddressOf HandleStartJoggingRequest
        _opcodeHandlers(ShowstopperNetOpcodes.SET_JOG_SPEED) = AddressOf HandleSetJoggingSpeedRequest
        _opcodeHandlers(ShowstopperNetOpcodes.SET_JOG_POSITION) = AddressOf HandleSetJoggingPositionRequest
        _opcodeHandlers(ShowstopperNetOpcodes.STOP_JOGGING) = AddressOf HandleStopJoggingRequest
        _opcodeHandlers(ShowstopperNetOpcodes.GET_CUE_INFORMATION) = AddressOf HandleGetCueInformationRequest
        _opcodeHandlers(ShowstopperNetOpcodes.GO_CUE) = AddressOf HandleGoCueRequest
        _opcodeHandlers(ShowstopperNetOpcodes.LOAD_NEXT_CUE) = AddressOf HandleLoadNextCueRequest
        _opcodeHandlers(ShowstopperNetOpcodes.LOAD_PREV_CUE) = AddressOf HandleLoadPrevCueRequest
        _opcodeHandlers(ShowstopperNetOpcodes.JUMP_TO_CUE) = AddressOf HandleJumpToCueRequest
        _opcodeHandlers(ShowstopperNetOpcodes.DEADMAN_DOWN) = AddressOf HandleDeadmanDown
        _opcodeHandlers(ShowstopperNetOpcodes.DEADMAN_UP) = AddressOf HandleDeadmanUp
        _opcodeHandlers(ShowstopperNetOpcodes.GET_SELECTED_MOTOR_INFORMATION) = AddressOf HandleGetSelectedMotorInformation
    End Sub

    ''' <summary>
    ''' Releasing the deadman notifies the listener, then clears IsHTR on the playback manager; the
    ''' reply just echoes the opcode.
    ''' </summary>
    Private Function HandleDeadmanUp(requestlist As String()) As String

        If Listener IsNot Nothing Then
            Listener.DeadmanButtonUp(Me)
        End If
        _playbackManager.IsHTR = False

        ActivityLog.LogInfo(Me, "Deadman Button Released")
        Return ShowstopperNetOpcodes.DEADMAN_UP
    End Function

    ''' <summary>
    ''' Pressing the deadman is the counterpart of HandleDeadmanUp: it sets IsHTR on the playback
    ''' manager after notifying the listener, and the reply echoes the opcode.
    ''' </summary>
    Private Function HandleDeadmanDown(requestlist As String()) As String

        If Listener IsNot Nothing Then
            Listener.DeadmanButtonDown(Me)
        End If
        _playbackManager.IsHTR = True

        ActivityLog.LogInfo(Me, "Deadman Button Pressed")

        Return ShowstopperNetOpcodes.DEADMAN_DOWN
    End Function

    ''' <summary>
    ''' The Jump, Previous, Next and Go handlers share one pattern: notify the listener if present,
    ''' log, and echo the opcode back as the acknowledgement.
    ''' </summary>
    Private Function HandleJumpToCueRequest(requestlist As String()) As String
        If Listener IsNot Nothing Then Listener.JumpButtonDown(Me)

        ActivityLog.LogInfo(Me, "Jump Button Pressed")

        Return ShowstopperNetOpcodes.JUMP_TO_CUE
    End Function

    Private Function HandleLoadPrevCueRequest(requestlist As String()) As String
        If Listener IsNot Nothing Then Listener.PrevButtonDown(Me)
        ActivityLog.LogInfo(Me, "Previous Button Pressed")
        Return ShowstopperNetOpcodes.LOAD_PREV_CUE
    End Function

    Private Function HandleLoadNextCueRequest(requestlist As String()) As String
        If Listener IsNot Nothing Then Listener.NextButtonDown(Me)
        ActivityLog.LogInfo(Me, "Next Button Pressed")
        Return ShowstopperNetOpcodes.LOAD_NEXT_CUE
    End Function

    Private Function HandleGoCueRequest(requestlist As String()) As String
        If Listener IsNot Nothing Then Listener.GoButtonDown(Me)

        ActivityLog.LogInfo(Me, "Go Button Pressed")

        Return ShowstopperNetOpcodes.GO_CUE
    End Function

    ''' <summary>
    ''' Unlike the plain button handlers, starting a jog replies with the motor details, so the
    ''' Consolette learns what it is jogging.
    ''' </summary>
    Private Function HandleStartJoggingRequest(requestlist As String()) As String
        If Me.Listener IsNot Nothing Then
            Listener.JogButtonDown(Me)
        End If

        ActivityLog.LogInfo(Me, "Consolette Jogging")

        Return GetMotorInfoResponse(ShowstopperNetOpcodes.START_JOGGING)
    End Function

    Private Function HandleGetSelectedMotorInformation(requestlist As String()) As String
        Return GetMotorInfoResponse(ShowstopperNetOpcodes.GET_SELECTED_MOTOR_INFORMATION)
    End Function

    Private Function GetMotorInfoResponse(ByVal opcode As String) As String
        ' Reply layout is "opcode,name,position,faults", all read from the current JogManager,
        ' which must not be Nothing here.
        Return String.Format("{0},{1},{2},{3}",
                                 opcode,
                                 JogManager.JoggingName,
                                 JogManager.JoggingPosition,
                                 JogManager.JoggingFaults)
    End Function

    Private Function HandleStopJoggingRequest(requestlist As String()) As String
        If Me.Listener IsNot Nothing Then
            Listener.JogButtonUp(Me)
        End If

        ActivityLog.LogInfo(Me, "Jog Button Released")

        Return ShowstopperNetOpcodes.STOP_JOGGING
    End Function

    Private Function HandleSetJoggingPositionRequest(requestlist As String()) As String

        ' With no motor selected the reply is "opcode,NO MOTOR,0, ,N/A"; this check comes before
        ' validation, so even a malformed request gets that reply.
        If Not JogManager.IsAnythingSelected Then
            Return String.Format("{0},{1},0, ,N/A", ShowstopperNetOpcodes.SET_JOG_POSITION, "NO MOTOR")
        End If

        'Tossed Malformed Request
        If requestlist.Length < 3 Then
            Return String.Empty
        End If

        Dim checkedWhole As Integer
        Dim checkedFraction As Double
        ' Both fields are checked with TryParse first so the Parse calls in ParseSplitDouble
        ' cannot throw; any field that fails gives an empty reply.
        If Not Integer.TryParse(requestlist(1).Trim(), checkedWhole) OrElse Not Double.TryParse(requestlist(2).Trim(), checkedFraction) Then
            Return String.Empty
        End If

        Dim position As Double = ParseSplitDouble(requestlist(1), requestlist(2))

        ' The listener gets the combined value; the reply then reads JogManager again and adds
        ' IncrementAmount as a fifth field.
        If Listener IsNot Nothing Then Listener.JogPositionChange(Me, position)

        Return String.Format("{0},{1},{2},{3},{4}",
                                 ShowstopperNetOpcodes.SET_JOG_POSITION,
                                 JogManager.JoggingName,
                                 JogManager.JoggingPosition,
                                 JogManager.JoggingFaults,
                                 JogManager.IncrementAmount)
    End Function

    ''' <summary>
    ''' Rebuilds a signed value from separate whole and fraction fields, dividing the fraction by
    ''' ten. Example: "-3" and "5" give 3 + 0.5 = 3.5, negated to -3.5; "3" and "12" give 3 + 1.2 =
    ''' 4.2.
    ''' </summary>
    Private Function ParseSplitDouble(ByVal wholeValue As String, ByVal fractionValue As String) As Double

        'Trim whitespace
        wholeValue = wholeValue.Trim()
        fractionValue = fractionValue.Trim()

        'Parse Values
        Dim whole As Integer = Integer.Parse(wholeValue)
        Dim fraction As Double = Double.Parse(fractionValue)

        fraction /= 10

        'Sum fraction components and apply sign
        Dim complete As Double = Math.Abs(whole) + Math.Abs(fraction)
        ' The sign is taken from either part because a whole of 0 cannot carry it: "0" and "-5"
        ' give -0.5.
        complete = If((whole < 0) Or (fraction < 0), complete * -1, complete)

        Return complete

    End Function

    Private Function HandleSetJoggingSpeedRequest(requestlist As String()) As String

        If Not JogManager.IsAnythingSelected Then
            Return String.Format("{0},{1},0, ,N/A", ShowstopperNetOpcodes.SET_JOG_SPEED, "NO MOTOR")
        End If


        'Tossed Malformed Request
        If requestlist.Length < 2 Then
            ' Needs the opcode plus one speed field; a missing or non-integer speed gives an empty
            ' reply.
            Return String.Empty
        End If

        Dim joggingSpeedWhole As Integer
        If Not Integer.TryParse(requestlist(1), joggingSpeedWhole) Then
            Return String.Empty
        End If

        'Use the current known 'Loading' status to save the translation process if possible
        Dim joggingSpeedFaults As String = JogManager.JoggingFaults

        ' Stays 0 when no listener is set, otherwise holds the speed the listener returns for the
        ' requested paddle value. Faults were read before that call, so the reply shows the state
        ' before this change.
        Dim joggingReturnSpeed As Integer

        If Me.Listener IsNot Nothing Then
            joggingReturnSpeed = Listener.JogPaddleChange(Me, joggingSpeedWhole)
        End If

        'The Consolette fault message for an unconfirmed motor is 'FAULT', so we actually check for that string value
        Dim joggingReturnFault As Integer = CInt(If(joggingSpeedFaults = "FAULT", 0, Math.Min(Math.Abs(joggingReturnSpeed - 128) / 127 * 100, 100)))

        'Update Gear Selection 
        Dim forward = If(joggingSpeedWhole > 128, "FWD", "REV")

        ' Percent is the returned speed's distance from 128 over 127, capped at 100 and forced to
        ' 0 when faults read "FAULT". Example: returned 192 gives 64/127*100 ≈ 50.4, converted to
        ' 50. Direction uses the requested value: above 128 is FWD, 128 or less is REV. So a
        ' request of 200 answered with 192 ends "FWD 50%".
        Return String.Format("{0},{1},{2},{3},{4} {5}%",
                                        ShowstopperNetOpcodes.SET_JOG_SPEED,
                                         JogManager.JoggingName, JogManager.JoggingPosition, joggingSpeedFaults,
                                        forward, joggingReturnFault)

    End Function
    '''<summary>
    '''Processes a cue information request, which updates the Consolette HUD
    '''to display the simulator status, fault notice, active cue and running cues.
    '''</summary>
    Private Function HandleGetCueInformationRequest(requestlist As String()) As String

        'Always report the simulator status
        Dim simulating As String = If(_cueSelectionManager.IsSimulating, "SIMULATOR", "LIVE")

        'Show this as a fault if anything is faulted
        Dim notice As String = If(_cueSelectionManager.IsAnyCueFaulted(), "Fault", " ")

        'The active cue option is empty by default
        Dim activeCue As String = " "

        'Show all cues that are currently running in this playback
        Dim runningCues As String = ""

        ' Only playback number 1 is consulted; if it does not exist the active cue stays a single
        ' space and the running list stays empty.
        Dim playback = _playbackManager.GetPlaybackByNumber(1)

        ' The current cue counts as active only when it is loaded and belongs to playback 1.
        If _playbackManager.CurrentCue IsNot Nothing AndAlso _playbackManager.CurrentCue.State.IsLoaded AndAlso playback IsNot Nothing AndAlso _playbackManager.CurrentCue.ContainsPlayback(playback) Then

            activeCue = _playbackManager.CurrentCue.CueNumber.ToString()

        End If

        If Me.IsHTR Then
            ' Example: cue 12 becomes "12" padded with five spaces to seven characters, then "
            ' HTR" is appended; with no active cue the single space is padded the same way.
            activeCue = activeCue.PadRight(7) + " HTR"

        End If

        Try
            Dim cueList As List(Of Cue)

            If playback IsNot Nothing Then
                ' Takes the head of each active sequence and keeps only Cue instances. Running
                ' ones are joined with single spaces, with the separator decided by position in
                ' this full list.
                cueList = playback.ActiveSequences.ToList().Select(Of IGoable)(Function(seq) seq.GetHead()).OfType(Of Cue)().ToList()
                For Each listedCue In cueList
                    'Cue is still running
                    If listedCue.State.IsRunning Then

                        runningCues &= listedCue.CueNumber.ToString
                        If cueList.Last IsNot listedCue Then
                            runningCues &= " "
                        End If
                    End If

                Next

            End If
        Catch ex As Exception
            ' A failure while building the running list is logged and the reply is still sent with
            ' whatever cue numbers were gathered before the error.
            ActivityLog.LogError("Showstopper Net", "Get running cue string failed")
            ActivityLog.LogException(ex)
        End Try

        ' Reply layout: opcode, SIMULATOR or LIVE, "Fault" or a space, active cue, running cues.
        Return String.Format("{0},{1},{2},{3},{4}",
                             ShowstopperNetOpcodes.GET_CUE_INFORMATION, simulating, notice, activeCue, runningCues)

    End Function

    '''<summary>
    '''Returns the current Showstopper3 version data for the Consolette
    '''</summary>
    Private Function HandleShowstopperInfoRequest(requestlist As String()) As String

        'Ignore the version information. We just tell the Consolette that there
        'are no available Showstoppers.
        'Additional multi Showstopper support may end up relying on this data

        Return "0,0"
    End Function

    ''' <summary>
    ''' Clears HTR before disconnecting so the playback manager is not left with HTR set after the
    ''' Consolette drops, then tells the listener if one is set.
    ''' </summary>
    Public Sub WatchdogTimeout()
        _playbackManager.IsHTR = False
        _connection.Disconnect()
        If _listener IsNot Nothing Then
            _listener.WatchdogTimeout(Me)
        End If
    End Sub
End Class
End Namespace
