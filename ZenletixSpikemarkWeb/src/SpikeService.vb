Option Strict Off

Imports Zenletix.SpikemarkCore
Imports WebSocketSharp
Imports WebSocketSharp.Server
Imports Zenletix.SpikemarkCore.Spikes
Imports Zenletix.SpikemarkCore.Movements
Imports Newtonsoft.Json

''' <summary>
''' Bridges a WebSocket endpoint on the Spike path to the pendant's spike selection and motor
''' movements. OnMessage reads incoming JSON carrying Action, MotorId and SpikeId and dispatches on
''' Action. One action copies a motor's current position into a spike, one selects a spike on the
''' pendant and loads it as a movement, and one sends a success notice to every session. The shared
''' broadcast methods push spike changes and load outcomes to all clients on this path. They send
''' nothing until SocketServer has been set by the constructor that takes a server.
''' </summary>
Public Class SpikeService
    Inherits WebSocketBehavior

    ''' <summary>
    ''' Stores the server in the shared SocketServer so the shared broadcast methods can reach this
    ''' path's sessions. A later call replaces it for every instance.
    ''' </summary>
    Public Sub New(sock As WebSocketServer)
        SocketServer = sock
    End Sub

    ''' <summary>
    ''' Leaves SocketServer as it was, so broadcasting still depends on the server-taking
    ''' constructor having run at least once.
    ''' </summary>
    Sub New()

    End Sub

    ''' <summary>
    ''' Shape of the JSON messages clients send to this endpoint.
    ''' </summary>
    Public Class SpikeSocketMessage
        Public Property Action As String
        Public Property MotorId As String
        Public Property SpikeId As String

        Sub New(a As String, m As String, s As String)
            Action = a
            MotorId = m
            SpikeId = s
        End Sub
    End Class
    ''' <summary>
    ''' Route this behavior is served under; the broadcast methods look up the same path to find its
    ''' sessions.
    ''' </summary>
    Public Shared ReadOnly Property Path As String = "/Spike"
    Friend Shared Property SocketServer As WebSocketServer

    Protected Overrides Sub OnMessage(e As MessageEventArgs)
        ' An Action value matching none of the branches below is ignored.
        Dim message As SpikeSocketMessage = JsonConvert.DeserializeObject(Of SpikeSocketMessage)(e.Data)
        If message.Action = "UpdateSpikePosition" Then
            UpdateSpikePosition(message.MotorId, message.SpikeId)
        ElseIf message.Action = "SelectSpike" Then
            ' The selection must be stored first, because LoadSpike reads SelectedSpike from the
            ' pendant rather than from its argument.
            WebServer.Instance.Pendant.SelectedSpike = message.SpikeId
            LoadSpike(message.SpikeId)
        ElseIf message.Action = "Success" Then
            ' Sessions is this behavior's own session manager, so every client on the path
            ' receives the notice, not only the sender.
            Sessions.Broadcast(JsonConvert.SerializeObject(New With {.Action = "Success", .Message = "You did it!"}))
        End If
    End Sub

    ''' <summary>
    ''' Any WebSocket error on a session stops pendant motion.
    ''' </summary>
    Protected Overrides Sub OnError(e As ErrorEventArgs)
        WebServer.Instance.Pendant.StopMotion()
    End Sub

    ''' <summary>
    ''' Each broadcast helper serializes an anonymous object whose Action names the event and whose
    ''' Id is the spike Guid as text. With no server set, they send nothing.
    ''' </summary>
    Public Shared Sub UpdateSpikeName(name As String, sid As Guid)
        If SocketServer IsNot Nothing Then
            Dim req = New With {.Action = "UpdateSpikeName", .Name = name, .Id = sid.ToString()}
            SocketServer.WebSocketServices(Path).Sessions.Broadcast(JsonConvert.SerializeObject(req))
        End If
    End Sub

    Public Shared Sub UpdateSpikeValue(val As Double, sid As Guid)
        If SocketServer IsNot Nothing Then
            Dim req = New With {.Action = "UpdateSpikeValue", .Value = val, .Id = sid.ToString()}
            SocketServer.WebSocketServices(Path).Sessions.Broadcast(JsonConvert.SerializeObject(req))
        End If
    End Sub

    Public Shared Sub RemoveSpike(sid As Guid)
        If SocketServer IsNot Nothing Then
            Dim req = New With {.Action = "RemoveSpike", .Id = sid.ToString()}
            SocketServer.WebSocketServices(Path).Sessions.Broadcast(JsonConvert.SerializeObject(req))
        End If
    End Sub

    Public Shared Sub AddSpike(sid As Guid, spike As Spike)
        If SocketServer IsNot Nothing Then
            ' The whole Spike object is serialized next to its Id, so clients receive every
            ' property Json.NET can read from it.
            Dim req = New With {.Action = "AddSpike", .Spike = spike, .Id = sid.ToString()}
            SocketServer.WebSocketServices(Path).Sessions.Broadcast(JsonConvert.SerializeObject(req))
        End If
    End Sub

    Public Shared Sub IllegalSpikeExecution(sid As Guid)
        If SocketServer IsNot Nothing Then
            Dim req = New With {.Action = "IllegalSpike", .Id = sid.ToString()}
            SocketServer.WebSocketServices(Path).Sessions.Broadcast(JsonConvert.SerializeObject(req))
        End If
    End Sub

    Public Shared Sub SpikeLoaded()
        If SocketServer IsNot Nothing Then
            Dim req = New With {.Action = "SpikeLoaded"}
            SocketServer.WebSocketServices(Path).Sessions.Broadcast(JsonConvert.SerializeObject(req))
        End If
    End Sub

    Public Shared Sub SpikeUnloaded()
        If SocketServer IsNot Nothing Then
            Dim req = New With {.Action = "SpikeUnloaded"}
            SocketServer.WebSocketServices(Path).Sessions.Broadcast(JsonConvert.SerializeObject(req))
        End If
    End Sub

    Public Sub UpdateSpikePosition(mid As String, sid As String)
        ' A spike id of "0" means no spike and skips the update. Id text that is not a Guid throws
        ' from the Guid constructor.
        If Not sid = "0" Then
            Dim motorId = New Guid(mid)
            Dim spikeId = New Guid(sid)
            ' Only a stagehand that is a Motor gets its current position copied into the spike's
            ' Value.
            Dim motor = TryCast(Show.Instance.Stagehands.GetById(motorId), Motor)
            If Not motor Is Nothing Then
                Dim spike = motor.GetSpikeByID(spikeId)
                spike.Value = motor.Position.Value
            End If
        End If
    End Sub

    Public Sub LoadSpike(sId As String)
        ' A selected spike of "0" tells clients the spike is unloaded. A selected stagehand of "0"
        ' makes the method do nothing.
        If WebServer.Instance.Pendant.SelectedSpike = "0" Then
            SpikeUnloaded()
        ElseIf Not WebServer.Instance.Pendant.SelectedStageHand = "0" Then
            Dim m = WebServer.Instance.Pendant.GetSelectedMotor()
            If Not m Is Nothing Then
                Dim spike = WebServer.Instance.Pendant.GetSelectedSpike()
                If Not spike Is Nothing Then
                    ' This is stupid; should be a bare constructor.
                    Dim movement As MotorMovement = NewMovePlease(m)
                    ' The movement's target position is the selected spike itself.
                    movement.Position = spike
                    ' Check for illegality
                    If ((spike.Value > m.Position.MaxForward) And (m.Position.Value > m.Position.MaxForward)) _
                        Or (spike.Value < m.Position.MinReverse) And (m.Position.Value < m.Position.MinReverse) Then
                        ' The load is refused when the spike and the motor are both beyond the
                        ' forward limit, or both below the reverse limit. For example, with
                        ' MaxForward 100 and MinReverse 0, a motor at 120 rejects spike 110 but
                        ' accepts spike 90.
                        IllegalSpikeExecution(spike.ID)
                        Return
                    End If
                    ' The movement is loaded and clients are notified only after the limit check
                    ' passes.
                    m.LoadMovement(movement)
                    SpikeLoaded()
                End If
            End If
        End If
    End Sub
    'Should be a Parameterless Constructor...Whatever
    Private Function NewMovePlease(m As Motor) As MotorMovement
        ' This is stupid; should be a bare constructor.
        If m.Movements.Count > 0 Then
            ' Any existing movement is cleared first. If that call throws here, it is repeated on
            ' the application dispatcher with Send priority, and Invoke blocks until it finishes.
            Try
                m.RemoveTheMTSMove()
            Catch ex As Exception
                ' Invoke(priority, delegate): Mono's WindowsBase has no Invoke(Action).
                System.Windows.Application.Current.Dispatcher.Invoke(System.Windows.Threading.DispatcherPriority.Send, New Action(Sub() m.RemoveTheMTSMove()))
            End Try
        End If
        Dim movement As MotorMovement = Nothing

        ' Construction falls back the same way. The dispatcher delegate clears the move again
        ' before assigning movement, and because Invoke blocks, movement is set before the return.
        Try
            movement = New MotorMovement(m)
        Catch ex As Exception
            System.Windows.Application.Current.Dispatcher.Invoke(System.Windows.Threading.DispatcherPriority.Send, New Action(Sub()
                                                                     m.RemoveTheMTSMove()
                                                                     movement = New MotorMovement(m)
                                                                 End Sub))
        End Try
        Return movement
    End Function

End Class
