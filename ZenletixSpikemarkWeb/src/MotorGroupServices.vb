Imports Zenletix.SpikemarkCore
Imports Newtonsoft.Json
Imports WebSocketSharp
Imports WebSocketSharp.Server


''' <summary>
''' Serves the group socket path. OnMessage turns client JSON into changes on a MotorGroup found
''' through Show.Instance.Stagehands, and the shared updaters push group events to every connected
''' client. When a request is rejected, the handler calls an updater to echo the stored value back.
''' </summary>
Public Class MotorGroupServices
    Inherits WebSocketBehavior


#Region "Properties & Constructors"
    ''' <summary>
    ''' Every updater finds its session host with WebSocketServices.Item(Path), so this key has to
    ''' equal the path the behavior is served on.
    ''' </summary>
    Public Shared ReadOnly Property Path As String = "/MotorGroup"
    ''' <summary>
    ''' Shared by all instances and sessions; each updater returns at once while it is Nothing, so
    ''' nothing is broadcast until an instance has been built with the server.
    ''' </summary>
    Friend Shared WithEvents SocketServer As WebSocketServer


    ''' <summary>
    ''' Overwrites the shared server, so the most recently constructed instance that received a
    ''' server decides where every updater broadcasts.
    ''' </summary>
    Public Sub New(ByVal sock As WebSocketSharp.Server.WebSocketServer)
        SocketServer = sock
    End Sub

    Public Sub New()
    End Sub
#End Region

#Region "Socket MSG Handler & Models"

    ''' <summary>
    ''' Deserializes the frame and picks a handler by exact, case-sensitive match on Action; an
    ''' unknown Action is ignored without a reply. For example
    ''' {"Action":"ChangeMinJog","Id":"&lt;group guid&gt;","Value":25} reaches ChangeMinJog with 25,
    ''' and Value is passed on as a Double for every numeric action.
    ''' </summary>
    Protected Overrides Sub OnMessage(e As MessageEventArgs)
        ' Only getting messages from view webapps.  This websocket isn't really interactive

        Dim message As MotorGroupSocketMessage = JsonConvert.DeserializeObject(Of MotorGroupSocketMessage)(e.Data)
        If message.Action = "ChangeDefaultSpeed" Then
            Me.ChangeDefaultSpeed(message.Id, message.Value)
            Return
        End If

        If message.Action = "ChangeDefaultAcel" Then
            Me.ChangeDefaultAcel(message.Id, message.Value)
            Return
        End If
        If message.Action = "ChangeMinJog" Then
            Me.ChangeMinJog(message.Id, message.Value)
            Return
        End If
        If message.Action = "ChangeMaxJog" Then
            Me.ChangeMaxJog(message.Id, message.Value)
            Return
        End If
        If message.Action = "ActivateAll" Then
            ' The activation actions use only Id; any Value sent with them is ignored.
            Me.ActivateAllChildren(message.Id)
            Return
        End If
        If message.Action = "DeactivateAll" Then
            Me.DeactivateAllChildren(message.Id)
            Return
        End If
    End Sub

    ''' <summary>
    ''' A socket error on this path is logged and also halts pendant motion, so a failing group
    ''' client stops movement for everyone.
    ''' </summary>
    Protected Overrides Sub OnError(e As WebSocketSharp.ErrorEventArgs)
        ActivityLog.Instance.AddLogItem(New LogItem("Motor Group Service", "Error: " & e.Message, TraceEventType.Error))
        WebServer.Instance.Pendant.StopMotion()

    End Sub

    ''' <summary>
    ''' Shape of an incoming frame: Action names the handler, Id is a group Guid in text form, and
    ''' Value carries the number for speed, acceleration and jog percentage changes.
    ''' </summary>
    Public Class MotorGroupSocketMessage
        Sub New(ByVal a As String, ByVal i As String, ByVal d As Double)
            Me.Action = a
            Me.Id = i
            Me.Value = d
        End Sub
        Public Property Action As String
        Public Property Id As String
        Public Property Value As Double


    End Class

#End Region

#Region "user Ui Updaters"

    ''' <summary>
    ''' Tells clients a motor joined the group gmId; the whole SimpleMotor is serialized into the
    ''' Motor field.
    ''' </summary>
    Public Shared Sub AddChildMotor(ByVal gmId As System.Guid, ByVal sm As SimpleMotor)
        If SocketServer Is Nothing Then Return
        Dim msg = New With {.Action = "NewChildAdded", .Id = gmId.ToString(), .Motor = sm}


        ' Sessions.Broadcast sends to every session on this path, not only to the client that
        ' caused the change.
        SocketServer.WebSocketServices.Item(Path).Sessions.Broadcast(JsonConvert.SerializeObject(msg))
    End Sub
    Public Shared Sub RemoveChildMotor(ByVal mId As System.Guid)
        If SocketServer Is Nothing Then Return
        Dim msg = New With {.Action = "RemoveChild", .Id = mId.ToString()}


        SocketServer.WebSocketServices.Item(Path).Sessions.Broadcast(JsonConvert.SerializeObject(msg))
    End Sub
    Public Shared Sub UpdateGroupName(ByVal name As String, ByVal mid As System.Guid)
        If SocketServer Is Nothing Then Return
        Dim msg = New With {.Action = "UpdateGroupName", .Name = name, .Id = mid.ToString}

        SocketServer.WebSocketServices.Item(Path).Sessions.Broadcast(JsonConvert.SerializeObject(msg))
    End Sub
    ''' <summary>
    ''' Sends the full serialized SimpleMotorGroup under Group rather than just its id.
    ''' </summary>
    Public Shared Sub NewGroupAdded(ByVal mg As SimpleMotorGroup)
        If SocketServer Is Nothing Then Return
        Dim msg = New With {.Action = "NewGroupAdded", .Group = mg}

        SocketServer.WebSocketServices.Item(Path).Sessions.Broadcast(JsonConvert.SerializeObject(msg))
    End Sub
    Public Shared Sub RemoveGroup(ByVal mid As System.Guid)
        If SocketServer Is Nothing Then Return
        Dim msg = New With {.Action = "RemoveGroup", .Id = mid.ToString}

        SocketServer.WebSocketServices.Item(Path).Sessions.Broadcast(JsonConvert.SerializeObject(msg))
    End Sub
    Public Shared Sub UpdateGroupPosUnits(ByVal units As String, ByVal mid As System.Guid)
        If SocketServer Is Nothing Then Return
        Dim msg = New With {.Action = "UpdateGroupPosUnits", .Units = units, .Id = mid.ToString}
        SocketServer.WebSocketServices.Item(Path).Sessions.Broadcast(JsonConvert.SerializeObject(msg))
    End Sub
    ''' <summary>
    ''' Sends the position as ready-made text: N2 rounds to two decimals with the current culture's
    ''' separators, and Chr(177) sits between value and spread. Under en-US, pos 1234.567 and std
    ''' 0.1 give "1,234.57", that character, then "0.10".
    ''' </summary>
    Public Shared Sub UpdateGroupPosition(ByVal pos As Double, ByVal std As Double, ByVal mid As Guid)
        If SocketServer Is Nothing Then Return
        Dim positionText As String = String.Format("{0:N2} {1} {2:N2}", pos, Chr(177), std)
        Dim msg = New With {.Action = "UpdateGroupPosition", .Position = positionText, .Id = mid.ToString}

        SocketServer.WebSocketServices.Item(Path).Sessions.Broadcast(JsonConvert.SerializeObject(msg))
    End Sub
    Public Shared Sub UpdateConnection(ByVal status As Boolean, ByVal mid As System.Guid)
        If SocketServer Is Nothing Then Return
        Dim msg = New With {.Action = "UpdateGroupMotorConnection", .Status = status, .Id = mid.ToString}
        SocketServer.WebSocketServices.Item(Path).Sessions.Broadcast(JsonConvert.SerializeObject(msg))
    End Sub
    ''' <summary>
    ''' This and the four status updaters after it share one shape: an Action naming the condition,
    ''' its on or off Status, and the group id.
    ''' </summary>
    Public Shared Sub DriveFaultTripped(status As Boolean, mid As System.Guid)
        If SocketServer Is Nothing Then Return
        Dim msg = New With {.Action = "DriveFaultTripped", .Status = status, .Id = mid.ToString}
        SocketServer.WebSocketServices.Item(Path).Sessions.Broadcast(JsonConvert.SerializeObject(msg))
    End Sub

    Public Shared Sub EStopTripped(ByVal status As Boolean, ByVal mid As System.Guid)
        If SocketServer Is Nothing Then Return
        Dim msg = New With {.Action = "EStopTripped", .Status = status, .Id = mid.ToString}
        SocketServer.WebSocketServices.Item(Path).Sessions.Broadcast(JsonConvert.SerializeObject(msg))
    End Sub

    Public Shared Sub FwdLimitTriggered(ByVal status As Boolean, ByVal mid As System.Guid)
        If SocketServer Is Nothing Then Return
        Dim msg = New With {.Action = "FwdLimitTriggered", .Status = status, .Id = mid.ToString}
        SocketServer.WebSocketServices.Item(Path).Sessions.Broadcast(JsonConvert.SerializeObject(msg))
    End Sub

    Public Shared Sub RevLimitTriggered(ByVal status As Boolean, ByVal mid As System.Guid)
        If SocketServer Is Nothing Then Return
        Dim msg = New With {.Action = "RevLimitTriggered", .Status = status, .Id = mid.ToString}
        SocketServer.WebSocketServices.Item(Path).Sessions.Broadcast(JsonConvert.SerializeObject(msg))
    End Sub

    Public Shared Sub UltLimitTriggered(ByVal status As Boolean, ByVal mid As System.Guid)
        If SocketServer Is Nothing Then Return
        Dim msg = New With {.Action = "UltLimitTriggered", .Status = status, .Id = mid.ToString}
        SocketServer.WebSocketServices.Item(Path).Sessions.Broadcast(JsonConvert.SerializeObject(msg))
    End Sub

    ''' <summary>
    ''' Besides announcing changes, ChangeDefaultSpeed calls this with the stored value to put a
    ''' client's rejected entry back.
    ''' </summary>
    Public Shared Sub DefaultSpeedChanged(ByVal speed As Double, ByVal mid As System.Guid)
        If SocketServer Is Nothing Then Return
        Dim msg = New With {.Action = "DefaultSpeedChanged", .Speed = speed, .Id = mid.ToString}
        SocketServer.WebSocketServices.Item(Path).Sessions.Broadcast(JsonConvert.SerializeObject(msg))
    End Sub
    Public Shared Sub DefaultAcelChanged(ByVal acel As Double, ByVal mid As System.Guid)
        If SocketServer Is Nothing Then Return
        Dim msg = New With {.Action = "DefaultAcelChanged", .Acel = acel, .Id = mid.ToString}
        SocketServer.WebSocketServices.Item(Path).Sessions.Broadcast(JsonConvert.SerializeObject(msg))
    End Sub
    Public Shared Sub MinJogChanged(ByVal minJog As Double, ByVal mid As System.Guid)
        If SocketServer Is Nothing Then Return
        Dim msg = New With {.Action = "MinJogChanged", .MinJog = minJog, .Id = mid.ToString}
        SocketServer.WebSocketServices.Item(Path).Sessions.Broadcast(JsonConvert.SerializeObject(msg))
    End Sub
    Public Shared Sub MaxJogChanged(ByVal maxJog As Double, ByVal mid As System.Guid)
        If SocketServer Is Nothing Then Return
        Dim msg = New With {.Action = "MaxJogChanged", .MaxJog = maxJog, .Id = mid.ToString}
        SocketServer.WebSocketServices.Item(Path).Sessions.Broadcast(JsonConvert.SerializeObject(msg))
    End Sub
    Public Shared Sub UpdateChildrenPosition(ByVal txt As String, ByVal mid As System.Guid)
        If SocketServer Is Nothing Then Return
        Dim msg = New With {.Action = "GroupedChildPositionChanged", .MotorString = txt, .Id = mid.ToString}
        SocketServer.WebSocketServices.Item(Path).Sessions.Broadcast(JsonConvert.SerializeObject(msg))
    End Sub
    ''' <summary>
    ''' Takes the id as text because MotorMotionServices passes the pendant's SelectedStageHand
    ''' string straight in.
    ''' </summary>
    Public Shared Sub ShowGroupPositionList(mid As String)
        If SocketServer Is Nothing Then Return
        Dim msg = New With {.Action = "ShowGroupedChildWindow", .Id = mid}
        SocketServer.WebSocketServices.Item(Path).Sessions.Broadcast(JsonConvert.SerializeObject(msg))
    End Sub

#End Region


#Region "user methods"
    ''' <summary>
    ''' Applies a new default speed to one group. New Guid throws FormatException for badly formed
    ''' text, and a success sends no confirmation from here.
    ''' </summary>
    Sub ChangeDefaultSpeed(ByVal mid As String, ByVal speed As Double)
        Dim groupId As Guid = New Guid(mid)
        ' TryCast yields Nothing for a stagehand of another type, so only groups are changed.
        Dim mg = TryCast(Show.Instance.Stagehands.GetById(groupId), MotorGroup)
        If mg Is Nothing Then Return
        ' Zero or negative input, such as 0 or -5, is refused, and the current default is
        ' broadcast so every client's field returns to the stored speed.
        If speed <= 0 Then
            DefaultSpeedChanged(mg.Speed.DefaultValue, mg.ID)
            Return
        End If
        mg.Speed.DefaultValue = speed
    End Sub

    ''' <summary>
    ''' Same pattern as ChangeDefaultSpeed, but for Speed.DefaultAccel; input at or below zero
    ''' rebroadcasts the stored value.
    ''' </summary>
    Sub ChangeDefaultAcel(ByVal mid As String, ByVal acel As Double)
        Dim groupId As Guid = New Guid(mid)
        Dim mg = TryCast(Show.Instance.Stagehands.GetById(groupId), MotorGroup)
        If mg Is Nothing Then Return
        If acel <= 0 Then
            DefaultAcelChanged(mg.Speed.DefaultAccel, mg.ID)
            Return
        End If
        mg.Speed.DefaultAccel = acel

    End Sub

    ''' <summary>
    ''' Accepts 0 to 99 inclusive, checked before rounding. 99.4 passes and CInt stores 99, while
    ''' 99.5 is refused. CInt rounds halves to even, so 12.5 stores 12.
    ''' </summary>
    Sub ChangeMinJog(ByVal mid As String, ByVal val As Double)
        Dim groupId As Guid = New Guid(mid)
        Dim mg = TryCast(Show.Instance.Stagehands.GetById(groupId), MotorGroup)
        If mg Is Nothing Then Return
        If val < 0 Or val > 99 Then
            MinJogChanged(mg.Speed.MinJoggingPercentage, mg.ID)
            Return
        End If
        mg.Speed.MinJoggingPercentage = CInt(val)
    End Sub

    ''' <summary>
    ''' Accepts 1 to 100, checked before rounding, so 0.7 is refused even though CInt would make it
    ''' 1, and 1.5 is stored as 2. Out-of-range input rebroadcasts the stored maximum.
    ''' </summary>
    Sub ChangeMaxJog(ByVal mid As String, ByVal val As Double)
        Dim groupId As Guid = New Guid(mid)
        Dim mg = TryCast(Show.Instance.Stagehands.GetById(groupId), MotorGroup)
        If mg Is Nothing Then Return
        If val < 1 Or val > 100 Then
            MaxJogChanged(mg.Speed.MaxJoggingPercentage, mg.ID)
            Return
        End If
        mg.Speed.MaxJoggingPercentage = CInt(val)
    End Sub


    ''' <summary>
    ''' Sets Active on every motor of the group; an id that is not a group changes nothing.
    ''' </summary>
    Sub ActivateAllChildren(ByVal mid As String)
        Dim mg As MotorGroup
        mg = TryCast(Show.Instance.Stagehands.GetById(New Guid(mid)), MotorGroup)
        If mg IsNot Nothing Then
            For Each m In mg.Motors
                m.Active = True
            Next

        End If
    End Sub

    ''' <summary>
    ''' Mirror of ActivateAllChildren that clears Active on every motor of the group.
    ''' </summary>
    Sub DeactivateAllChildren(ByVal mid As String)
        Dim mg As MotorGroup
        mg = TryCast(Show.Instance.Stagehands.GetById(New Guid(mid)), MotorGroup)
        If mg IsNot Nothing Then
            For Each m In mg.Motors
                m.Active = False
            Next

        End If
    End Sub
#End Region

End Class
