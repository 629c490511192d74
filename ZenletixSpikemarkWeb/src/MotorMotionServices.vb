Option Infer On

Imports Zenletix.SpikemarkCore
Imports Zenletix.SpikemarkCore.Jogging
Imports Zenletix.SpikemarkCore.Movements
Imports Newtonsoft.Json
Imports WebSocketSharp
Imports WebSocketSharp.Server

''' <summary>
''' Handles pendant motion requests and keeps one jog manager shared by every session.
''' SwitchToManualMode or the first MoveMotorBy creates it, JogIt and MoveMotorBy drive it, and
''' StopMovement ends it. MotionAllowed gates jogging and spikes, and the shared updaters record
''' modes on the pendant and echo state to all clients.
''' </summary>
Public Class MotorMotionServices

    Inherits WebSocketBehavior


#Region "Properties and Constructor"
    Public Shared ReadOnly Property Path As String = "/Motor/Motion"
    ''' <summary>
    ''' Shared with every instance. While it is Nothing the updaters return early, including
    ''' RunMode, JogMode and SpikeMode, which then also skip storing the mode on the pendant.
    ''' </summary>
    Friend Shared WithEvents SocketServer As WebSocketServer

    Public Sub New(ByVal sock As WebSocketSharp.Server.WebSocketServer)
        SocketServer = sock
    End Sub

    Public Sub New()
    End Sub

#End Region

#Region "Message Handler & Models"

    ''' <summary>
    ''' Dispatches on exact Action text, running one handler per message and ignoring unknown
    ''' actions. Numbers arrive in DoubleValue, and JogIt receives them through IntValue, so
    ''' {"Action":"JogIt","DoubleValue":-37.6} jogs at -38.
    ''' </summary>
    Protected Overrides Sub OnMessage(ByVal e As MessageEventArgs)


        Dim message As MotorMotionSocketMessage = JsonConvert.DeserializeObject(Of MotorMotionSocketMessage)(e.Data)
        If message.Action = "StopMotion" Then
            Me.StopMovement()
            Return
        End If
        If message.Action = "EndGroupEJog" Then
            Me.EndGroupEncoderJog()
            Return
        End If
        If message.Action = "AllowMotion" Then
            Me.AllowMotion()
            Return
        End If
        If message.Action = "SwitchToManualMode" Then
            Me.SwitchToManualMode(message.Id)
            Return
        End If
        If message.Action = "HtrPing" Then
            Me.HtrPing()
            Return
        End If
        If message.Action = "JogIt" Then
            Me.JogIt(message.IntValue, message.Id)
            Return
        End If
        If message.Action = "MoveMotorBy" Then
            Me.MoveMotorBy(message.DoubleValue, message.Id)
            Return
        End If

        If message.Action = "MotorIncrementIs" Then
            Me.MotorIncrementIs(message.DoubleValue)
            Return
        End If
        If message.Action = "JogMode" Then
            JogMode(message.Mode)
            Return
        End If
        If message.Action = "RunMode" Then
            RunMode(message.Mode)
            Return
        End If
        If message.Action = "SpikeMode" Then
            SpikeMode(message.Mode)
            Return
        End If
        If message.Action = "MoveToPosition" Then
            Me.ExecuteSpike(message.Id)
            Return
        End If
        If message.Action = "Success" Then
            Sessions.Broadcast(JsonConvert.SerializeObject(New With {.Action = "Success", .Message = "You did it!"}))
            Return
        End If
    End Sub

    ''' <summary>
    ''' Only pendant motion is stopped here; unlike StopMovement, the shared jog manager and the
    ''' watchdog timer are left as they are.
    ''' </summary>
    Protected Overrides Sub OnError(ByVal e As WebSocketSharp.ErrorEventArgs)
        WebServer.Instance.Pendant.StopMotion()
    End Sub

    Public Class MotorMotionSocketMessage
        Public Sub New(ByVal a As String, ByVal i As String, ByVal db As Double, Optional ByVal m As String = "")
            Me.Action = a
            Me.Id = i
            Me.DoubleValue = db
            Me.Mode = m
        End Sub
        Public Property Action As String
        Public Property Id As String
        Public Property DoubleValue As Double
        Public Property Mode As String
        Public ReadOnly Property IntValue As Integer
            Get
                ' Convert.ToInt32 rounds to nearest with halves to even, so 2.5 gives 2, 3.5 gives
                ' 4 and -1.5 gives -2; a value outside the Int32 range throws OverflowException.
                Return Convert.ToInt32(DoubleValue)
            End Get
        End Property

    End Class

#End Region

#Region "user Ui Updaters"
    ''' <summary>
    '''  Tells the client what the default increment is ... this set's the edit box in motor control
    ''' </summary>
    Public Shared Sub SetMotorIncrement(ByVal inc As Double)
        If SocketServer Is Nothing Then Return
        Dim msg = New With {.Action = "SetMotorIncrament", .Amount = inc}


        SocketServer.WebSocketServices.Item(Path).Sessions.Broadcast(JsonConvert.SerializeObject(msg))
    End Sub
    ''' <summary>
    '''  Tells the client what the Run mode is
    ''' </summary>
    Public Shared Sub RunMode(ByVal mode As String)
        ' The guard comes first, so without a server the mode is neither recorded on the pendant
        ' nor sent.
        If SocketServer Is Nothing Then Return
        WebServer.Instance.Pendant.RunMode = mode
        Dim msg = New With {.Action = "RunMode", .Mode = mode}

        SocketServer.WebSocketServices.Item(Path).Sessions.Broadcast(JsonConvert.SerializeObject(msg))
    End Sub

    ''' <summary>
    '''  Tells the client what the Jog mode is
    ''' </summary>
    Public Shared Sub JogMode(ByVal mode As String)
        If SocketServer Is Nothing Then Return
        WebServer.Instance.Pendant.JogMode = mode
        Dim msg = New With {.Action = "JogMode", .Mode = mode}

        SocketServer.WebSocketServices.Item(Path).Sessions.Broadcast(JsonConvert.SerializeObject(msg))
    End Sub
    ''' <summary>
    '''  Tells the client what the Spike mode is
    ''' </summary>
    Public Shared Sub SpikeMode(ByVal mode As String)
        If SocketServer Is Nothing Then Return
        WebServer.Instance.Pendant.SpikeMode = mode
        Dim msg = New With {.Action = "SpikeMode", .Mode = mode}
        SocketServer.WebSocketServices.Item(Path).Sessions.Broadcast(JsonConvert.SerializeObject(msg))
    End Sub
    ''' <summary>
    '''  Updates the spiking windows when things are running
    ''' </summary>
    Public Shared Sub UpdateSpikeStatus(ByVal status As String)
        ' This class sends "running" when a spike starts, and "stopped" or "done" when it ends or
        ' cannot start.
        If SocketServer Is Nothing Then Return
        Dim msg = New With {.Action = "MoveToSpikeStatus", .Status = status}
        SocketServer.WebSocketServices.Item(Path).Sessions.Broadcast(JsonConvert.SerializeObject(msg))
    End Sub

    Public Shared Sub NoJogPastSoftLimit()
        If SocketServer Is Nothing Then Return
        Dim msg = New With {.Action = "NoJogPastLimit"}
        SocketServer.WebSocketServices.Item(Path).Sessions.Broadcast(JsonConvert.SerializeObject(msg))
    End Sub

#End Region

#Region "User Motor/group/fx Controls"

    Private _mtsMotor As Motor
    ''' <summary>
    ''' One manager for the whole process, shared by all sessions: a new one from any client
    ''' replaces the old, and StopMovement from any client ends it.
    ''' </summary>
    Private Shared Property JogManager As BaseJogManager

    ''' <summary>
    ''' Stops the pendant, stops the watchdog timer, zeroes the clients' increment field and ends
    ''' any jog, then clears the manager so the next MoveMotorBy builds and preps a new one.
    ''' </summary>
    Sub StopMovement()

        WebServer.Instance.Pendant.StopMotion()
        WebServer.Instance.Pendant.Watchdog.StopTimer()
        SetMotorIncrement(0)

        If JogManager IsNot Nothing Then
            JogManager.EndJog()
            JogManager = Nothing
        End If

    End Sub

    ''' <summary>
    ''' Always stops first; motion is then disallowed only when a group is selected, so later jog,
    ''' increment and spike requests are refused until AllowMotion.
    ''' </summary>
    Sub EndGroupEncoderJog()

        Me.StopMovement()
        If WebServer.Instance.Pendant.GetSelectedMotorGroup Is Nothing Then
            Exit Sub
        End If
        WebServer.Instance.Pendant.MotionAllowed = False
    End Sub

    Sub AllowMotion()
        WebServer.Instance.Pendant.MotionAllowed = True

        WebServer.Instance.Pendant.Watchdog.StartTimer()
    End Sub

    ''' <summary>
    ''' Keeps the HTR alive whenever someone changes tabs or goes to motor controls
    ''' </summary>
    Sub HtrPing()
        WebServer.Instance.Pendant.Watchdog.Kick()

    End Sub

    ''' <summary>
    ''' Ignored unless a stagehand is selected, motion is allowed and a jog manager already exists.
    ''' JogIt never creates one, so SwitchToManualMode or MoveMotorBy must run first.
    ''' </summary>
    Sub JogIt(ByVal speed As Integer, ByVal mid As String)

        If WebServer.Instance.Pendant.SelectedStageHand = "0" Then
            Exit Sub
        End If


        If WebServer.Instance.Pendant.MotionAllowed = False Then

            Exit Sub
        End If

        If JogManager Is Nothing Then Exit Sub

        JogManager.ChangeJogSpeed(speed)
        ShowGroupPosition()

    End Sub

    ''' <summary>
    ''' Moves a Motor or Motor Group in increments "UpOrDown"
    ''' </summary>
    ''' <param name="mid">"UpOrDown"</param>
    Sub MoveMotorBy(ByVal inc As Double, ByVal mid As String)
        ' "0" stands for no selection; a zero increment returns early and so never creates a jog
        ' manager.
        If WebServer.Instance.Pendant.SelectedStageHand = "0" Then Return
        If inc.Equals(0.0) Then Return

        If WebServer.Instance.Pendant.MotionAllowed = False Then Exit Sub

        ' The manager is built and prepped only once and later calls reuse it; one made by
        ' SwitchToManualMode is used without PrepJog.
        If JogManager Is Nothing Then
            CreateJogManager()
            JogManager.PrepJog()
        End If
        JogManager.IncrementJogPosition(inc, 0)
        ShowGroupPosition()
    End Sub

    Private Shared Sub ShowGroupPosition()
        If TypeOf (WebServer.Instance.Pendant.GetSelectedStagehand()) Is MotorGroup Then
            MotorGroupServices.ShowGroupPositionList(WebServer.Instance.Pendant.SelectedStageHand)
        End If

    End Sub


    ''' <summary>
    ''' Ends any current jog, then wraps the selected stagehand in a one-item list with
    ''' EmptyGroupProvider, so a motor is never resolved to a parent group. A later matching check
    ''' replaces an earlier one, and if none matches, JogManager stays Nothing.
    ''' </summary>
    Private Shared Sub CreateJogManager()
        If JogManager IsNot Nothing Then
            JogManager.EndJog()
            JogManager = Nothing
        End If
        Dim lst As IdentityStagehandList = New IdentityStagehandList(New List(Of Stagehand) From {WebServer.Instance.Pendant.GetSelectedStagehand}, New EmptyGroupProvider())
        If lst.IsUngroupedMotors Then
            JogManager = New MotorsJogManager(lst)
        End If
        If lst.IsGroups Then
            JogManager = New GroupsJogManager(lst)
        End If
        If lst.IsFxs Then
            JogManager = New FxsJogManager(lst)
        End If
    End Sub

    ''' <summary>
    ''' Rebuilds the jog manager on every call and starts it at 1. An fx jog instead starts at the
    ''' digit that ends the selected id, so an id ending in "3" starts at 3.
    ''' </summary>
    Sub SwitchToManualMode(ByVal mid As String)
        Dim selectedId = WebServer.Instance.Pendant.SelectedStageHand
        If selectedId = "0" Then Return
        CreateJogManager()
        If JogManager IsNot Nothing Then

            Dim startValue As Integer = 1

            If JogManager.GetType Is GetType(FxsJogManager) Then
                ' Integer.Parse reads the last character alone, so it throws FormatException when
                ' that character is not a digit.
                startValue = Integer.Parse(CStr(selectedId(selectedId.Length - 1)))
            End If
            JogManager.StartJog(startValue)
            ShowGroupPosition()
        End If
    End Sub

    ''' <summary>
    ''' A zero increment is ignored; any other value is only echoed to the clients, not stored here.
    ''' </summary>
    Sub MotorIncrementIs(ByVal inc As Double)
        If inc.Equals(0.0) Then Return
        SetMotorIncrement(inc)
    End Sub


#End Region

#Region "User motor running"
    ''' <summary>
    ''' Runs the movement already loaded on the selected motor when a spike and a stagehand are
    ''' selected and motion is allowed. Only a MotorMovement with no Executor runs; another kind, or
    ''' none, returns without any status.
    ''' </summary>
    Public Sub ExecuteSpike(ByVal mId As String)
        If WebServer.Instance.Pendant.SelectedSpike = "0" Then Exit Sub
        If WebServer.Instance.Pendant.SelectedStageHand = "0" Then Exit Sub
        If WebServer.Instance.Pendant.MotionAllowed = False Then Exit Sub
        Dim selectedMotor As Motor
        selectedMotor = WebServer.Instance.Pendant.GetSelectedMotor()

        If selectedMotor Is Nothing Then Exit Sub

        ' The pendant's move is the one LoadSpike loaded: a movement of no cue.
        Dim movement As MotorMovement = TryCast(selectedMotor.LoadedMovement, MotorMovement)
        If movement IsNot Nothing AndAlso movement.Executor Is Nothing Then
            If Not movement.State.IsLoaded Then
                UpdateSpikeStatus("stopped")
                Return
            End If
            _mtsMotor = selectedMotor
            ' The handler is attached before RunMovement so a state change raised during the start
            ' is not missed.
            AddHandler _mtsMotor.PropertyChanged, AddressOf HandleMotorProperty

            selectedMotor.RunMovement(movement)
            UpdateSpikeStatus("running")
        End If


    End Sub
    ''' <summary>
    ''' Acts only on State changes, comparing by reference with the motor's own state objects.
    ''' SoftStopping reports "stopped" and Complete reports "done", and either one detaches the
    ''' handler; any other state keeps it attached.
    ''' </summary>
    Private Sub HandleMotorProperty(sender As Object, e As System.ComponentModel.PropertyChangedEventArgs)
        If e.PropertyName = "State" Then
            If _mtsMotor.State Is _mtsMotor.States(MotorStates.MotorState.MotorStateEnum.SoftStopping) Then
                UpdateSpikeStatus("stopped")
                RemoveHandler _mtsMotor.PropertyChanged, AddressOf HandleMotorProperty
            ElseIf _mtsMotor.State Is _mtsMotor.States(MotorStates.MotorState.MotorStateEnum.Complete) Then
                UpdateSpikeStatus("done")
                RemoveHandler _mtsMotor.PropertyChanged, AddressOf HandleMotorProperty
            End If
        End If
    End Sub

#End Region

End Class
