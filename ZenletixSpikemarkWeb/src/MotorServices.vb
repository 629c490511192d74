Imports Zenletix.SpikemarkCore
Imports Newtonsoft.Json
Imports WebSocketSharp
Imports WebSocketSharp.Server

Public Class MotorServices
    Inherits WebSocketBehavior

    ''' <summary>
    ''' Every shared broadcaster looks the service up as SocketServer.WebSocketServices(Path). This
    ''' value must therefore match the path this behavior was registered under on the server.
    ''' </summary>
    Private Shared _Path As String = "/Motor"
    Public Shared ReadOnly Property Path As String
        Get
            Return _Path
        End Get
    End Property
    ''' <summary>
    ''' This is shared by all instances, including the per-session ones the server creates, so the
    ''' static broadcasters can reach the server without any session object. Each static sender
    ''' tests it for Nothing first and silently drops its message while it is unset.
    ''' </summary>
    Friend Shared Property SocketServer As WebSocketServer

    ''' <summary>
    ''' The only effect is to store sock in the shared SocketServer, which turns on every shared
    ''' broadcaster. A second call replaces the earlier server for all of them.
    ''' </summary>
    Public Sub New(sock As WebSocketServer)
        SocketServer = sock
    End Sub

    ''' <summary>
    ''' This constructor takes no arguments, as the generic registration in the socket library
    ''' requires for per-session creation. It leaves SocketServer untouched.
    ''' </summary>
    Public Sub New()
    End Sub

    ''' <summary>
    ''' This is the shape of every inbound message. Action picks the handler in OnMessage. Id
    ''' usually holds a motor or group Guid as text, but for PendantVersion it holds the version
    ''' string. Value carries the number for setting changes.
    ''' </summary>
    Public Class MotorSocketMessage
        Public Property Action As String
        Public Property Id As String
        ''' <summary>
        ''' When the JSON has no Value key, this stays 0. The speed and acceleration handlers reject
        ''' 0, so such a message only echoes the current setting back.
        ''' </summary>
        Public Property Value As Double
        Public Sub New(a As String, i As String, v As Double)
            Action = a
            Id = i
            Value = v
        End Sub

    End Class

    ''' <summary>
    ''' This runs once for each text message received on a session. Action is compared against fixed
    ''' strings in order, and the first match runs. An Action that matches no branch is ignored with
    ''' no reply.
    ''' </summary>
    Protected Overrides Sub OnMessage(e As MessageEventArgs)
        Dim m As MotorSocketMessage = JsonConvert.DeserializeObject(Of MotorSocketMessage)(e.Data)
        If m.Action = "ConnectToMotor" Then
            ConnectToMotor(m.Id)
        ElseIf m.Action = "DisconnectFromMotor" Then
            DisconnectFromMotor(m.Id)
        ElseIf m.Action = "UpdateSelectedMotor" Then
            SelectMotor(m.Id)
        ElseIf m.Action = "PendantVersion" Then
            ' This is the reply to the GetVersion broadcast sent by GetPendantVersion. The client
            ' puts its version text in Id, and it is stored on the pendant as is.
            WebServer.Instance.Pendant.Version = m.Id
        ElseIf m.Action = "NetworkStatus" Then
            ' The reply goes out as a broadcast, so every connected client receives NetworkAlive,
            ' not just the one that asked.
            NetworkAlive()
        ElseIf m.Action = "CheckLimits" Then
            CheckLimits(m.Id)
        ElseIf m.Action = "ToggleActive" Then
            ToggleActive(m.Id)
        ElseIf m.Action = "ChangeDefaultSpeed" Then
            ChangeDefaultSpeed(m.Id, m.Value)
        ElseIf m.Action = "ChangeDefaultAcel" Then
            ChangeDefaultAcel(m.Id, m.Value)
        ElseIf m.Action = "ChangeMinJog" Then
            ChangeMinJog(m.Id, m.Value)
        ElseIf m.Action = "ChangeMaxJog" Then
            ChangeMaxJog(m.Id, m.Value)
        ElseIf m.Action = "ChangeMinRev" Then
            ChangeMinRev(m.Id, m.Value)
        ElseIf m.Action = "ChangeMaxFwd" Then
            ChangeMaxFwd(m.Id, m.Value)
        ElseIf m.Action = "ResetPosition" Then
            ResetPosition(m.Id, m.Value)
        ElseIf m.Action = "GetChildPositions" Then
            UpdateChildPositions(m.Id)
        ElseIf m.Action = "Success" Then
            ' Me.Sessions is this service's session set, the same set the shared methods reach
            ' through SocketServer and Path, so this also reaches every client.
            Me.Sessions.Broadcast(JsonConvert.SerializeObject(New With {.Action = "Success", .Message = "You did it!"}))
        End If
    End Sub

    ''' <summary>
    ''' Any socket error on a session is logged and then halts pendant motion. A dropped or faulty
    ''' client connection therefore stops movement instead of leaving it running.
    ''' </summary>
    Protected Overrides Sub OnError(e As ErrorEventArgs)
        ActivityLog.Instance.AddLogItem(New LogItem("Motor Service", "Error: " & e.Message, TraceEventType.Error))
        WebServer.Instance.Pendant.StopMotion()
    End Sub

    ''' <summary>
    ''' The whole SimpleMotor is serialized under the Motor key, so clients see whatever public
    ''' properties that type exposes.
    ''' </summary>
    Public Shared Sub NewMotorAdded(motor As SimpleMotor)

        If (SocketServer IsNot Nothing) Then
            Dim msg = New With {.Action = "NewMotorAdded", .Motor = motor}
            SocketServer.WebSocketServices(Path).Sessions.Broadcast(JsonConvert.SerializeObject(msg))
        End If

    End Sub

    Public Shared Sub NewFxAdded(fx As Models.SimpleFx)

        If (SocketServer IsNot Nothing) Then
            Dim msg = New With {.Action = "NewFxAdded", .Fx = fx}
            SocketServer.WebSocketServices(Path).Sessions.Broadcast(JsonConvert.SerializeObject(msg))
        End If

    End Sub

    ''' <summary>
    ''' This asks every client to report its version. Clients answer with a PendantVersion message,
    ''' which OnMessage stores on the pendant.
    ''' </summary>
    Public Shared Sub GetPendantVersion()

        If (SocketServer IsNot Nothing) Then
            Dim msg = New With {.Action = "GetVersion"}
            SocketServer.WebSocketServices(Path).Sessions.Broadcast(JsonConvert.SerializeObject(msg))
        End If

    End Sub

    Public Shared Sub NetworkAlive()

        If (SocketServer IsNot Nothing) Then
            Dim msg = New With {.Action = "NetworkAlive"}
            SocketServer.WebSocketServices(Path).Sessions.Broadcast(JsonConvert.SerializeObject(msg))
        End If

    End Sub

    Public Shared Sub ChangeSelectedMotor(mid As String)
        If (SocketServer IsNot Nothing) Then
            Dim msg = New With {.Action = "MotorSelectionChanged", .Id = mid}
            SocketServer.WebSocketServices(Path).Sessions.Broadcast(JsonConvert.SerializeObject(msg))
        End If
    End Sub

    ''' <summary>
    ''' isGrouped travels with the id so clients can tell whether the motor belongs to a group
    ''' entry.
    ''' </summary>
    Public Shared Sub UpdateMotorName(name As String, mid As Guid, isGrouped As Boolean)

        If (SocketServer IsNot Nothing) Then
            Dim msg = New With {.Action = "UpdateMotorName", .Name = name, .Id = mid.ToString(), .isGrouped = isGrouped}
            SocketServer.WebSocketServices(Path).Sessions.Broadcast(JsonConvert.SerializeObject(msg))
        End If
    End Sub

    ''' <summary>
    ''' One fx maps to four client entries, and each one is renamed. For example, the name Haze
    ''' gives four messages, all named "Fx: Haze", with ids equal to the Guid text followed by 1, 2,
    ''' 3 and 4.
    ''' </summary>
    Public Shared Sub UpdateFxName(name As String, fid As Guid)

        If (SocketServer IsNot Nothing) Then
            Dim msg = New With {.Action = "UpdateFxName", .Name = $"Fx: {name}", .Id = $"{fid.ToString()}1", .isGrouped = False}
            SocketServer.WebSocketServices(Path).Sessions.Broadcast(JsonConvert.SerializeObject(msg))
            msg = New With {.Action = "UpdateFxName", .Name = $"Fx: {name}", .Id = $"{fid.ToString()}2", .isGrouped = False}
            SocketServer.WebSocketServices(Path).Sessions.Broadcast(JsonConvert.SerializeObject(msg))
            msg = New With {.Action = "UpdateFxName", .Name = $"Fx: {name}", .Id = $"{fid.ToString()}3", .isGrouped = False}
            SocketServer.WebSocketServices(Path).Sessions.Broadcast(JsonConvert.SerializeObject(msg))
            msg = New With {.Action = "UpdateFxName", .Name = $"Fx: {name}", .Id = $"{fid.ToString()}4", .isGrouped = False}
            SocketServer.WebSocketServices(Path).Sessions.Broadcast(JsonConvert.SerializeObject(msg))
        End If
    End Sub


    ''' <summary>
    ''' This renames a single fx output. It uses the UpdateMotorName action and leaves the name
    ''' without the "Fx: " prefix. outNum is appended as is, so 3 targets the same entry as the
    ''' third message of UpdateFxName.
    ''' </summary>
    Public Shared Sub UpdateFxOutputName(name As String, fid As Guid, outNum As Integer)

        If (SocketServer IsNot Nothing) Then
            Dim msg = New With {.Action = "UpdateMotorName", .Name = $"{name}", .Id = $"{fid.ToString()}{outNum}", .isGrouped = False}
            SocketServer.WebSocketServices(Path).Sessions.Broadcast(JsonConvert.SerializeObject(msg))
        End If
    End Sub

    ''' <summary>
    ''' Position is sent as the raw double. ResetPosition and UpdateChildPositions also call this to
    ''' report positions.
    ''' </summary>
    Public Shared Sub UpdateMotorPosition(pos As Double, mid As Guid, isGrouped As Boolean)

        If (SocketServer IsNot Nothing) Then
            Dim msg = New With {.Action = "UpdateMotorPosition", .Position = pos, .Id = mid.ToString(), .isGrouped = isGrouped}
            SocketServer.WebSocketServices(Path).Sessions.Broadcast(JsonConvert.SerializeObject(msg))
        End If

    End Sub

    ''' <summary>
    ''' status is not sent here. The message itself is the signal that the soft forward limit was
    ''' passed.
    ''' </summary>
    Public Shared Sub MotorPastSoftFwdLimit(mid As Guid, isGrouped As Boolean)

        If (SocketServer IsNot Nothing) Then
            Dim msg = New With {.Action = "SoftFwdLimit", .Id = mid.ToString(), .isGrouped = isGrouped}
            SocketServer.WebSocketServices(Path).Sessions.Broadcast(JsonConvert.SerializeObject(msg))
        End If

    End Sub

    Public Shared Sub MotorPastSoftRevLimit(mid As Guid, isGrouped As Boolean)

        If (SocketServer IsNot Nothing) Then
            Dim msg = New With {.Action = "SoftRevLimit", .Id = mid.ToString(), .isGrouped = isGrouped}
            SocketServer.WebSocketServices(Path).Sessions.Broadcast(JsonConvert.SerializeObject(msg))
        End If

    End Sub

    Public Shared Sub UpdateMotorPosUnits(units As String, mid As Guid, isGrouped As Boolean)

        If (SocketServer IsNot Nothing) Then
            Dim msg = New With {.Action = "UpdateMotorPosUnits", .Units = units, .Id = mid.ToString(), .isGrouped = isGrouped}
            SocketServer.WebSocketServices(Path).Sessions.Broadcast(JsonConvert.SerializeObject(msg))
        End If

    End Sub

    Public Shared Sub RemoveMotor(mid As Guid, isGrouped As Boolean)

        If (SocketServer IsNot Nothing) Then
            Dim msg = New With {.Action = "RemoveMotor", .Id = mid.ToString(), .isGrouped = isGrouped}
            SocketServer.WebSocketServices(Path).Sessions.Broadcast(JsonConvert.SerializeObject(msg))
        End If

    End Sub

    Public Shared Sub RemoveFx(fid As Guid)

        If (SocketServer IsNot Nothing) Then
            Dim msg = New With {.Action = "RemoveFx", .Id = fid.ToString()}
            SocketServer.WebSocketServices(Path).Sessions.Broadcast(JsonConvert.SerializeObject(msg))
        End If

    End Sub

    ''' <summary>
    ''' The status and isGrouped flags travel together, so a client can update either a standalone
    ''' motor entry or a grouped one.
    ''' </summary>
    Public Shared Sub UpdateMotorConnection(status As Boolean, mid As Guid, isGrouped As Boolean)

        If (SocketServer IsNot Nothing) Then
            Dim msg = New With {.Action = "UpdateMotorConnection", .Status = status, .Id = mid.ToString(), .isGrouped = isGrouped}
            SocketServer.WebSocketServices(Path).Sessions.Broadcast(JsonConvert.SerializeObject(msg))
        End If

    End Sub

    ''' <summary>
    ''' This sends the same connection status to all four entries of the fx, suffixes 1 to 4, under
    ''' the motor action name. Clients therefore handle fx outputs like motors.
    ''' </summary>
    Public Shared Sub UpdateFxConnection(status As Boolean, fid As Guid)

        If (SocketServer IsNot Nothing) Then
            Dim msg = New With {.Action = "UpdateMotorConnection", .Status = status, .Id = $"{fid.ToString()}1", .isGroupd = False}
            SocketServer.WebSocketServices(Path).Sessions.Broadcast(JsonConvert.SerializeObject(msg))
            msg = New With {.Action = "UpdateMotorConnection", .Status = status, .Id = $"{fid.ToString()}2", .isGroupd = False}
            SocketServer.WebSocketServices(Path).Sessions.Broadcast(JsonConvert.SerializeObject(msg))
            msg = New With {.Action = "UpdateMotorConnection", .Status = status, .Id = $"{fid.ToString()}3", .isGroupd = False}
            SocketServer.WebSocketServices(Path).Sessions.Broadcast(JsonConvert.SerializeObject(msg))
            msg = New With {.Action = "UpdateMotorConnection", .Status = status, .Id = $"{fid.ToString()}4", .isGroupd = False}
            SocketServer.WebSocketServices(Path).Sessions.Broadcast(JsonConvert.SerializeObject(msg))
        End If

    End Sub

    ''' <summary>
    ''' CheckLimits calls this, along with the other fault and limit senders, to report a motor's
    ''' current switch states on demand.
    ''' </summary>
    Public Shared Sub DriveFaultTripped(status As Boolean, mid As Guid, isGrouped As Boolean)

        If (SocketServer IsNot Nothing) Then
            Dim msg = New With {.Action = "DriveFaultTripped", .Status = status, .Id = mid.ToString(), .isGrouped = isGrouped}
            SocketServer.WebSocketServices(Path).Sessions.Broadcast(JsonConvert.SerializeObject(msg))
        End If

    End Sub

    Public Shared Sub EStopTripped(status As Boolean, mid As Guid, isGrouped As Boolean)

        If (SocketServer IsNot Nothing) Then
            Dim msg = New With {.Action = "EStopTripped", .Status = status, .Id = mid.ToString(), .isGrouped = isGrouped}
            SocketServer.WebSocketServices(Path).Sessions.Broadcast(JsonConvert.SerializeObject(msg))
        End If

    End Sub

    ''' <summary>
    ''' An fx e-stop is sent under the same EStopTripped action as motors, once for each of the four
    ''' fx entries.
    ''' </summary>
    Public Shared Sub FxEStopTripped(status As Boolean, fid As Guid)

        If (SocketServer IsNot Nothing) Then
            Dim msg = New With {.Action = "EStopTripped", .Status = status, .Id = $"{fid.ToString()}1", .isGrouped = False}
            SocketServer.WebSocketServices(Path).Sessions.Broadcast(JsonConvert.SerializeObject(msg))
            msg = New With {.Action = "EStopTripped", .Status = status, .Id = $"{fid.ToString()}2", .isGrouped = False}
            SocketServer.WebSocketServices(Path).Sessions.Broadcast(JsonConvert.SerializeObject(msg))
            msg = New With {.Action = "EStopTripped", .Status = status, .Id = $"{fid.ToString()}3", .isGrouped = False}
            SocketServer.WebSocketServices(Path).Sessions.Broadcast(JsonConvert.SerializeObject(msg))
            msg = New With {.Action = "EStopTripped", .Status = status, .Id = $"{fid.ToString()}4", .isGrouped = False}
            SocketServer.WebSocketServices(Path).Sessions.Broadcast(JsonConvert.SerializeObject(msg))
        End If

    End Sub

    Public Shared Sub StoppingTripped(status As Boolean, mid As Guid, isGrouped As Boolean)

        If (SocketServer IsNot Nothing) Then
            Dim msg = New With {.Action = "StoppingTripped", .Status = status, .Id = mid.ToString(), .isGrouped = isGrouped}
            SocketServer.WebSocketServices(Path).Sessions.Broadcast(JsonConvert.SerializeObject(msg))
        End If

    End Sub

    Public Shared Sub FwdLimitTriggered(status As Boolean, mid As Guid, isGrouped As Boolean)

        If (SocketServer IsNot Nothing) Then
            Dim msg = New With {.Action = "FwdLimitTriggered", .Status = status, .Id = mid.ToString(), .isGrouped = isGrouped}
            SocketServer.WebSocketServices(Path).Sessions.Broadcast(JsonConvert.SerializeObject(msg))
        End If

    End Sub

    Public Shared Sub RevLimitTriggered(status As Boolean, mid As Guid, isGrouped As Boolean)

        If (SocketServer IsNot Nothing) Then
            Dim msg = New With {.Action = "RevLimitTriggered", .Status = status, .Id = mid.ToString(), .isGrouped = isGrouped}
            SocketServer.WebSocketServices(Path).Sessions.Broadcast(JsonConvert.SerializeObject(msg))
        End If

    End Sub

    Public Shared Sub FwdInterlockTriggered(status As Boolean, mid As Guid, isGrouped As Boolean)

        If (SocketServer IsNot Nothing) Then
            Dim msg = New With {.Action = "FwdInterlockTriggered", .Status = status, .Id = mid.ToString(), .isGrouped = isGrouped}
            SocketServer.WebSocketServices(Path).Sessions.Broadcast(JsonConvert.SerializeObject(msg))
        End If

    End Sub

    Public Shared Sub RevInterlockTriggered(status As Boolean, mid As Guid, isGrouped As Boolean)

        If (SocketServer IsNot Nothing) Then
            Dim msg = New With {.Action = "RevInterlockTriggered", .Status = status, .Id = mid.ToString(), .isGrouped = isGrouped}
            SocketServer.WebSocketServices(Path).Sessions.Broadcast(JsonConvert.SerializeObject(msg))
        End If

    End Sub

    Public Shared Sub AllStopInterlockTriggered(status As Boolean, mid As Guid, isGrouped As Boolean)

        If (SocketServer IsNot Nothing) Then
            Dim msg = New With {.Action = "AllStopInterlockTriggered", .Status = status, .Id = mid.ToString(), .isGrouped = isGrouped}
            SocketServer.WebSocketServices(Path).Sessions.Broadcast(JsonConvert.SerializeObject(msg))
        End If

    End Sub

    Public Shared Sub ExternalFaultTriggered(status As Boolean, mid As Guid, isGrouped As Boolean)

        If (SocketServer IsNot Nothing) Then
            Dim msg = New With {.Action = "ExternalFaultTriggered", .Status = status, .Id = mid.ToString(), .isGrouped = isGrouped}
            SocketServer.WebSocketServices(Path).Sessions.Broadcast(JsonConvert.SerializeObject(msg))
        End If

    End Sub

    Public Shared Sub XGrooveTriggered(status As Boolean, mid As Guid, isGrouped As Boolean)

        If (SocketServer IsNot Nothing) Then
            Dim msg = New With {.Action = "XGrooveTriggered", .Status = status, .Id = mid.ToString(), .isGrouped = isGrouped}
            SocketServer.WebSocketServices(Path).Sessions.Broadcast(JsonConvert.SerializeObject(msg))
        End If

    End Sub

    Public Shared Sub OverweightTriggered(status As Boolean, mid As Guid, isGrouped As Boolean)

        If (SocketServer IsNot Nothing) Then
            Dim msg = New With {.Action = "OverweightTriggered", .Status = status, .Id = mid.ToString(), .isGrouped = isGrouped}
            SocketServer.WebSocketServices(Path).Sessions.Broadcast(JsonConvert.SerializeObject(msg))
        End If

    End Sub

    Public Shared Sub UnderweightTriggered(status As Boolean, mid As Guid, isGrouped As Boolean)

        If (SocketServer IsNot Nothing) Then
            Dim msg = New With {.Action = "UnderweightTriggered", .Status = status, .Id = mid.ToString(), .isGrouped = isGrouped}
            SocketServer.WebSocketServices(Path).Sessions.Broadcast(JsonConvert.SerializeObject(msg))
        End If

    End Sub

    Public Shared Sub UltLimitTriggered(status As Boolean, mid As Guid, isGrouped As Boolean)

        If (SocketServer IsNot Nothing) Then
            Dim msg = New With {.Action = "UltLimitTriggered", .Status = status, .Id = mid.ToString(), .isGrouped = isGrouped}
            SocketServer.WebSocketServices(Path).Sessions.Broadcast(JsonConvert.SerializeObject(msg))
        End If

    End Sub

    ''' <summary>
    ''' This reports the forward soft limit after a change. ChangeMaxFwd writes the limit but sends
    ''' nothing itself.
    ''' </summary>
    Public Shared Sub UpdateMaxFwdPos(pos As Double, mid As Guid, isGrouped As Boolean)

        If (SocketServer IsNot Nothing) Then
            Dim msg = New With {.Action = "UpdateMaxFwdPos", .Position = pos, .Id = mid.ToString(), .isGrouped = isGrouped}
            SocketServer.WebSocketServices(Path).Sessions.Broadcast(JsonConvert.SerializeObject(msg))
        End If

    End Sub

    Public Shared Sub UpdateMinRevPos(pos As Double, mid As Guid, isGrouped As Boolean)

        If (SocketServer IsNot Nothing) Then
            Dim msg = New With {.Action = "UpdateMinRevPos", .Position = pos, .Id = mid.ToString(), .isGrouped = isGrouped}
            SocketServer.WebSocketServices(Path).Sessions.Broadcast(JsonConvert.SerializeObject(msg))
        End If

    End Sub

    ''' <summary>
    ''' ToggleActive flips Active on a motor. This method is the outbound form of that state for a
    ''' single motor entry.
    ''' </summary>
    Public Shared Sub UpdateActive(active As Boolean, mid As Guid, isGrouped As Boolean)

        If (SocketServer IsNot Nothing) Then
            Dim msg = New With {.Action = "UpdateActive", .Active = active, .Id = mid.ToString(), .isGrouped = isGrouped}
            SocketServer.WebSocketServices(Path).Sessions.Broadcast(JsonConvert.SerializeObject(msg))
        End If

    End Sub

    ''' <summary>
    ''' This sends the active state to all four fx entries, suffixes 1 to 4, under the same
    ''' UpdateActive action that motors use.
    ''' </summary>
    Public Shared Sub UpdateFxActive(active As Boolean, fid As Guid)

        If (SocketServer IsNot Nothing) Then
            Dim msg = New With {.Action = "UpdateActive", .Active = active, .Id = $"{fid.ToString()}1", .isGroupd = False}
            SocketServer.WebSocketServices(Path).Sessions.Broadcast(JsonConvert.SerializeObject(msg))
            msg = New With {.Action = "UpdateActive", .Active = active, .Id = $"{fid.ToString()}2", .isGroupd = False}
            SocketServer.WebSocketServices(Path).Sessions.Broadcast(JsonConvert.SerializeObject(msg))
            msg = New With {.Action = "UpdateActive", .Active = active, .Id = $"{fid.ToString()}3", .isGroupd = False}
            SocketServer.WebSocketServices(Path).Sessions.Broadcast(JsonConvert.SerializeObject(msg))
            msg = New With {.Action = "UpdateActive", .Active = active, .Id = $"{fid.ToString()}4", .isGroupd = False}
            SocketServer.WebSocketServices(Path).Sessions.Broadcast(JsonConvert.SerializeObject(msg))
        End If

    End Sub

    ''' <summary>
    ''' This carries no id, so clients clear every motor entry at once.
    ''' </summary>
    Public Shared Sub RemoveAllMotors()

        If (SocketServer IsNot Nothing) Then
            Dim msg = New With {.Action = "RemoveAllMotors"}
            SocketServer.WebSocketServices(Path).Sessions.Broadcast(JsonConvert.SerializeObject(msg))
        End If

    End Sub

    ''' <summary>
    ''' Besides reporting changes, ChangeDefaultSpeed uses this to echo the stored value back when
    ''' it rejects an input. That echo lets the client revert its field. No isGrouped key is sent.
    ''' </summary>
    Public Shared Sub UpdateMotorDefaultSpeed(speed As Double, mid As Guid)

        If (SocketServer IsNot Nothing) Then
            Dim msg = New With {.Action = "DefaultSpeedChanged", .Speed = speed, .Id = mid.ToString()}
            SocketServer.WebSocketServices(Path).Sessions.Broadcast(JsonConvert.SerializeObject(msg))
        End If

    End Sub

    ''' <summary>
    ''' ChangeDefaultAcel also uses this to echo back the stored acceleration when its input is zero
    ''' or negative.
    ''' </summary>
    Public Shared Sub UpdateMotorDefaultAcel(acel As Double, mid As Guid)

        If (SocketServer IsNot Nothing) Then
            Dim msg = New With {.Action = "DefaultAcelChanged", .Acel = acel, .Id = mid.ToString()}
            SocketServer.WebSocketServices(Path).Sessions.Broadcast(JsonConvert.SerializeObject(msg))
        End If

    End Sub

    ''' <summary>
    ''' ChangeMinJog uses this to send back the stored percentage when its input falls outside 0 to
    ''' 99.
    ''' </summary>
    Public Shared Sub UpdateMotorMinJog(value As Double, mid As Guid)

        If (SocketServer IsNot Nothing) Then
            Dim msg = New With {.Action = "MinJogChanged", .MinJog = value, .Id = mid.ToString()}
            SocketServer.WebSocketServices(Path).Sessions.Broadcast(JsonConvert.SerializeObject(msg))
        End If

    End Sub

    ''' <summary>
    ''' ChangeMaxJog uses this to send back the stored percentage when its input falls outside 1 to
    ''' 100.
    ''' </summary>
    Public Shared Sub UpdateMotorMaxJog(value As Double, mid As Guid)

        If (SocketServer IsNot Nothing) Then
            Dim msg = New With {.Action = "MaxJogChanged", .MaxJog = value, .Id = mid.ToString()}
            SocketServer.WebSocketServices(Path).Sessions.Broadcast(JsonConvert.SerializeObject(msg))
        End If

    End Sub

    Public Shared Sub UpdatePositionError(posErr As Boolean, mid As Guid, isGrouped As Boolean)

        If (SocketServer IsNot Nothing) Then
            Dim msg = New With {.Action = "UpdateMotorPositionError", .PosErr = posErr, .Id = mid.ToString(), .isGrouped = isGrouped}
            SocketServer.WebSocketServices(Path).Sessions.Broadcast(JsonConvert.SerializeObject(msg))
        End If

    End Sub

    Public Shared Sub UpdateGroupError(grpErr As Boolean, mid As Guid, isGrouped As Boolean)

        If (SocketServer IsNot Nothing) Then
            Dim msg = New With {.Action = "UpdateMotorGroupError", .GrpErr = grpErr, .Id = mid.ToString(), .isGrouped = isGrouped}
            SocketServer.WebSocketServices(Path).Sessions.Broadcast(JsonConvert.SerializeObject(msg))
        End If

    End Sub

    ''' <summary>
    ''' The id text is stored without any checks. The other handlers treat the value "0" as no
    ''' selection and do nothing while it holds.
    ''' </summary>
    Sub SelectMotor(mid As String)

        WebServer.Instance.Pendant.SelectedStageHand = mid

    End Sub

    ''' <summary>
    ''' The pendant's current selection is the target. A motor is tried first, then a group, then an
    ''' fx, and the first one found is connected. When nothing is selected, or no lookup finds
    ''' anything, nothing happens and no reply is sent.
    ''' </summary>
    Sub ConnectToMotor(mid As String)

        If (WebServer.Instance.Pendant.SelectedStageHand <> "0") Then
            Dim m As Motor = WebServer.Instance.Pendant.GetSelectedMotor()
            If (m IsNot Nothing) Then
                m.Connection.Connect()
            Else
                Dim g As MotorGroup = WebServer.Instance.Pendant.GetSelectedMotorGroup()
                If (g IsNot Nothing) Then
                    g.Connection.Connect()
                Else
                    Dim f As Fx = WebServer.Instance.Pendant.GetSelectedFx()
                    If (f IsNot Nothing) Then
                        f.Connection.Connect()
                    End If
                End If
            End If
        End If

    End Sub

    ''' <summary>
    ''' The lookup order matches ConnectToMotor: motor, then group, then fx. Only the first one
    ''' found is disconnected.
    ''' </summary>
    Sub DisconnectFromMotor(mid As String)

        If (WebServer.Instance.Pendant.SelectedStageHand <> "0") Then
            Dim m As Motor = WebServer.Instance.Pendant.GetSelectedMotor()
            If (m IsNot Nothing) Then
                m.Connection.Disconnect()
            Else
                Dim g As MotorGroup = WebServer.Instance.Pendant.GetSelectedMotorGroup()
                If (g IsNot Nothing) Then
                    g.Connection.Disconnect()
                Else
                    Dim f As Fx = WebServer.Instance.Pendant.GetSelectedFx()
                    If (f IsNot Nothing) Then
                        f.Connection.Disconnect()
                    End If
                End If
            End If
        End If

    End Sub

    ''' <summary>
    ''' This reports five switch states for the selected motor and does nothing for groups or fx.
    ''' EStop is passed through as a Boolean, while each of the others is true only when it equals
    ''' SwitchState.Activated. Every message is sent with isGrouped False.
    ''' </summary>
    Sub CheckLimits(mid As String)

        If (WebServer.Instance.Pendant.SelectedStageHand <> "0") Then
            Dim m As Motor = WebServer.Instance.Pendant.GetSelectedMotor()
            If (m IsNot Nothing) Then
                DriveFaultTripped(m.Faults.DriveFault = Stagehand.SwitchState.Activated, m.ID, False)
                EStopTripped(m.Faults.EStop, m.ID, False)
                FwdLimitTriggered(m.Faults.FwdLimitSwitch = Stagehand.SwitchState.Activated, m.ID, False)
                RevLimitTriggered(m.Faults.RevLimitSwitch = Stagehand.SwitchState.Activated, m.ID, False)
                UltLimitTriggered(m.Faults.UltimateLimitSwitch = Stagehand.SwitchState.Activated, m.ID, False)
            End If
        End If

    End Sub

    ''' <summary>
    ''' Unlike most handlers, this one uses the id in the message rather than the pendant selection.
    ''' New Guid throws on text that is not a Guid. TryCast yields Nothing for a group or fx, so
    ''' those are left unchanged.
    ''' </summary>
    Sub ToggleActive(mid As String)
        Dim motorId As Guid = New Guid(mid)
        Dim m As Motor = TryCast(Show.Instance.Stagehands.GetById(motorId), Motor)
        If (m IsNot Nothing) Then
            m.Active = Not m.Active
        End If
    End Sub

    ''' <summary>
    ''' A speed of 0 or less is rejected. For example, -5, or a message with no Value, only
    ''' broadcasts the current default so the client reverts. A positive value is stored, and this
    ''' method sends nothing in that case.
    ''' </summary>
    Sub ChangeDefaultSpeed(mid As String, speed As Double)

        If (WebServer.Instance.Pendant.SelectedStageHand <> "0") Then
            Dim m As Motor = WebServer.Instance.Pendant.GetSelectedMotor()
            If (m IsNot Nothing) Then
                If (speed <= 0) Then
                    UpdateMotorDefaultSpeed(m.Speed.DefaultValue, m.ID)
                Else
                    m.Speed.DefaultValue = speed
                End If
            End If
        End If

    End Sub

    ''' <summary>
    ''' This follows the same rule as ChangeDefaultSpeed: a value of 0 or less echoes the stored
    ''' DefaultAccel, and any positive value replaces it.
    ''' </summary>
    Sub ChangeDefaultAcel(mid As String, acel As Double)

        If (WebServer.Instance.Pendant.SelectedStageHand <> "0") Then
            Dim m As Motor = WebServer.Instance.Pendant.GetSelectedMotor()
            If (m IsNot Nothing) Then
                If (acel <= 0) Then
                    UpdateMotorDefaultAcel(m.Speed.DefaultAccel, m.ID)
                Else
                    m.Speed.DefaultAccel = acel
                End If
            End If
        End If

    End Sub

    ''' <summary>
    ''' Values from 0 to 99 inclusive are accepted. CInt rounds to the nearest integer and sends
    ''' halves to the even neighbour: 42.5 becomes 42 and 43.5 becomes 44. A value such as 99.4
    ''' passes the check and is stored as 99.
    ''' </summary>
    Sub ChangeMinJog(mid As String, val As Double)

        If (WebServer.Instance.Pendant.SelectedStageHand <> "0") Then
            Dim m As Motor = WebServer.Instance.Pendant.GetSelectedMotor()
            If (m IsNot Nothing) Then
                If (val < 0 Or val > 99) Then
                    UpdateMotorMinJog(m.Speed.MinJoggingPercentage, m.ID)
                Else
                    m.Speed.MinJoggingPercentage = CInt(val)
                End If
            End If
        End If

    End Sub

    ''' <summary>
    ''' Values from 1 to 100 inclusive are accepted and rounded by CInt, so 0.7 is rejected but 1.0
    ''' is stored as 1. A rejected value broadcasts the stored MaxJoggingPercentage instead.
    ''' </summary>
    Sub ChangeMaxJog(mid As String, val As Double)

        If (WebServer.Instance.Pendant.SelectedStageHand <> "0") Then
            Dim m As Motor = WebServer.Instance.Pendant.GetSelectedMotor()
            If (m IsNot Nothing) Then
                If (val < 1 Or val > 100) Then
                    UpdateMotorMaxJog(m.Speed.MaxJoggingPercentage, m.ID)
                Else
                    m.Speed.MaxJoggingPercentage = CInt(val)
                End If
            End If
        End If

    End Sub

    ''' <summary>
    ''' The value is assigned without any range check, and no broadcast is sent from here.
    ''' </summary>
    Sub ChangeMinRev(mid As String, val As Double)

        If (WebServer.Instance.Pendant.SelectedStageHand <> "0") Then
            Dim m As Motor = WebServer.Instance.Pendant.GetSelectedMotor()
            If (m IsNot Nothing) Then
                m.Position.MinReverse = val
            End If
        End If

    End Sub

    ''' <summary>
    ''' This is the same as ChangeMinRev but for the forward limit: the value is stored as is and
    ''' nothing is sent back.
    ''' </summary>
    Sub ChangeMaxFwd(mid As String, val As Double)

        If (WebServer.Instance.Pendant.SelectedStageHand <> "0") Then
            Dim m As Motor = WebServer.Instance.Pendant.GetSelectedMotor()
            If (m IsNot Nothing) Then
                m.Position.MaxForward = val
            End If
        End If

    End Sub

    ''' <summary>
    ''' This overwrites the selected motor's position reading, logs the old and new values, and then
    ''' reports the position to every client.
    ''' </summary>
    Sub ResetPosition(mid As String, val As Double)

        If (WebServer.Instance.Pendant.SelectedStageHand <> "0") Then
            Dim m As Motor = WebServer.Instance.Pendant.GetSelectedMotor()
            If (m IsNot Nothing) Then
                ' This flag stays False if the assignment throws. The wait loop is then skipped,
                ' and the broadcast reports the unchanged reading.
                Dim positionSet As Boolean = False
                Try
                    Dim oldPosition As Double = m.Position.Value
                    m.Position.Value = val
                    positionSet = True
                    ActivityLog.Instance.AddLogItem(New LogItem("Pendant Reset Position", $"Old position: {oldPosition} New position: {val}", TraceEventType.Information))
                Catch ex As Exception
                    ActivityLog.Instance.LogException(ex)
                End Try
                ' The group is looked up only to set the isGrouped flag on the final broadcast. It
                ' is not Nothing when the motor belongs to a group.
                Dim g As MotorGroup = Show.Instance.Stagehands.GetGroupMotorFromChildMotor(m)
                ' The loop polls every 100 ms until the reading is within 0.001 of the requested
                ' value. For example, a request of 12.0 with a reading of 11.9995 ends the wait.
                ' The session's handler thread is blocked while it waits.
                While positionSet AndAlso Not (Math.Abs(m.Position.Value - val) < 0.001)
                    Threading.Thread.Sleep(100)
                End While
                UpdateMotorPosition(m.Position.Value, m.ID, g IsNot Nothing)
            End If
        End If

    End Sub

    ''' <summary>
    ''' Every motor in the pendant's selected group is broadcast with isGrouped True. Nothing is
    ''' sent when the selection is not a group.
    ''' </summary>
    Sub UpdateChildPositions(gid As String)

        Dim mg As MotorGroup = WebServer.Instance.Pendant.GetSelectedMotorGroup()
        If (mg IsNot Nothing) Then
            For Each m As Motor In mg.Motors
                UpdateMotorPosition(m.Position.Value, m.ID, True)
            Next
        End If

    End Sub

End Class
