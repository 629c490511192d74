' Tracks the e-stop status of nodes 0 to 128 by listening on a multicast receiver bound to the
' show's Spikemark address. Each message is trimmed of ';', split on ',', and dispatched by its
' first field to a response handler; "OP1" is the only one, and it sets every node's status from
' its field in the message. If a status provider is registered for a node id, the provider's
' EStopStatus is used in place of the message field. Providers are held in two dictionaries (id to
' provider and provider to id) that must stay in step, and their PropertyChanged events push
' status and freshness to their node or move them to a new id. Dirty changes on any node mark this
' component dirty.
Imports ZENLETIX.Logging

Public Class Showstopper
    Inherits PersistableComponent

    ''' <summary>
    ''' Every loop runs To MAX_NODES inclusive, so 129 nodes exist, with ids 0 through 128.
    ''' </summary>
    Public Const MAX_NODES As Integer = 128
    Private _showstopperConnection As MulticastReceiver
    Private _responseHandlers As Dictionary(Of String, ResponseHandler)
    Private _nodesToStatusProviders As New Dictionary(Of Integer, IShowstopperNodeStatusProvider)
    Private _statusProvidersToNodes As New Dictionary(Of IShowstopperNodeStatusProvider, Integer)
    Private _nodes As Dictionary(Of Integer, ShowstopperNode)

    ''' <summary>
    ''' Nodes and handlers are built before the receiver starts, because incoming messages index
    ''' both; Show.Instance must already be set up.
    ''' </summary>
    Public Sub New()
        GenerateNodes()
        InitResponseHandlers()
        _showstopperConnection = New MulticastReceiver
        _showstopperConnection.LocalAddress = Show.Instance.SpikemarkIPAddr
        AddHandler _showstopperConnection.MessageReceived, AddressOf HandleNewMessage
        _showstopperConnection.InitializeSocket()
        _showstopperConnection.ReceiveBroadcastMessages()
    End Sub

    Public ReadOnly Property Nodes() As Dictionary(Of Integer, ShowstopperNode)
        Get
            Return _nodes
        End Get
    End Property

    ''' <summary>
    ''' Ends the current connection, rebinds to newIP and starts listening again; any failure is
    ''' logged, not rethrown.
    ''' </summary>
    Public Sub ChangeIPAddress(newIP As String)
        Try
            TerminateConnection()
            _showstopperConnection.LocalAddress = newIP

            _showstopperConnection.InitializeSocket()
            _showstopperConnection.ReceiveBroadcastMessages()
        Catch ex As Exception
            ActivityLog.LogError(Me, $"Error changing Showstopper IP address to {newIP}: {ex.Message}")
        End Try
    End Sub

    ''' <summary>
    ''' After the connection ends, UpdateStatus runs a freshness check on each node, so nodes that
    ''' now get no updates move toward Unknown.
    ''' </summary>
    Public Sub TerminateConnection()
        _showstopperConnection.EndConnection()
        UpdateStatus()
    End Sub

    ''' <summary>
    ''' Dictionary.Add throws ArgumentException if another provider already holds this node id or
    ''' this provider is added twice, and _nodes throws KeyNotFoundException for ids outside 0 to
    ''' 128. Through the node's Status setter, one assignment only makes the provider's status
    ''' pending; it shows once the same value is set again, for example by the next OP1 message.
    ''' </summary>
    Public Sub AddNodeProvider(statusProvider As IShowstopperNodeStatusProvider)
        AddHandler statusProvider.PropertyChanged, AddressOf HandleStatusProviderPropertyChanged
        _nodesToStatusProviders.Add(statusProvider.NodeId, statusProvider)
        _statusProvidersToNodes.Add(statusProvider, statusProvider.NodeId)
        Dim actualNode = _nodes(statusProvider.NodeId)
        actualNode.Status = statusProvider.EStopStatus
        actualNode.RequiresFreshness = statusProvider.RequiresFreshness
    End Sub

    ''' <summary>
    ''' The node is reset to Unknown and loses its name and Active flag, so any later OP1 message
    ''' decides its status again.
    ''' </summary>
    Public Sub RemoveNodeProvider(statusProvider As IShowstopperNodeStatusProvider)
        RemoveHandler statusProvider.PropertyChanged, AddressOf HandleStatusProviderPropertyChanged
        _nodesToStatusProviders.Remove(statusProvider.NodeId)
        _statusProvidersToNodes.Remove(statusProvider)
        _nodes(statusProvider.NodeId).Reset()
    End Sub

    ''' <summary>
    ''' Receives the whole split message, with the opcode at index 0 and node fields after it.
    ''' </summary>
    Private Delegate Sub ResponseHandler(responseList As String())
    Private Sub UpdateStatus()
        For Each node In Nodes.Values
            'getting the value checks freshness, which updates status
            Dim throwaway = node.Status
        Next
    End Sub

    Private Sub InitResponseHandlers()
        _responseHandlers = New Dictionary(Of String, ResponseHandler)
        ' Keys must equal the message's first field exactly, since HandleNewMessage looks the
        ' handler up by it.
        _responseHandlers.Add("OP1", AddressOf ParseOpcode1)
    End Sub

    Private Sub GenerateNodes()
        _nodes = New Dictionary(Of Integer, ShowstopperNode)

        For i As Integer = 0 To MAX_NODES
            Dim newNode As New ShowstopperNode(i)
            AddHandler newNode.IsDirtyChanged, AddressOf HandleDirtyChildren
            AddHandler newNode.PropertyChanged, AddressOf HandleChildPropertyChanged
            ' Starts each node clean after its handlers are attached; any later Name or Active
            ' change then marks this component dirty.
            newNode.IsDirty = False
            Nodes.Add(i, newNode)
        Next
    End Sub

    Private Sub HandleChildPropertyChanged(sender As Object, e As System.ComponentModel.PropertyChangedEventArgs)
        If e.PropertyName = "IsDirty" Then
            IsDirty = True
        End If
    End Sub

    Private Sub HandleDirtyChildren(sender As IPersistable)
        IsDirty = True
    End Sub
    ''' <summary>
    ''' Example: "OP1,0,1,2;" is trimmed to "OP1,0,1,2" and split into {"OP1","0","1","2"}, then
    ''' handed to ParseOpcode1. An unknown opcode raises KeyNotFoundException, which is caught and
    ''' logged together with any exception thrown by the handler.
    ''' </summary>
    Private Sub HandleNewMessage(msg As String)
        msg = msg.Trim(";")
        Dim msgList As String() = msg.Split(",")
        Try
            _responseHandlers(msgList(0)).Invoke(msgList)
        Catch ex As Exception
            ActivityLog.LogError(Me, $"Error parsing Showstopper response: {msgList(0)}")
        End Try

    End Sub

    Private Sub HandleStatusProviderPropertyChanged(sender As Object, e As System.ComponentModel.PropertyChangedEventArgs)
        ' The id is read after the change, so in the "NodeId" case it is already the new id;
        ' UpdateNodeId gets the old id from the reverse map.
        Dim statusProvider As IShowstopperNodeStatusProvider = sender
        Dim nodeId As Integer = statusProvider.NodeId

        If e.PropertyName = "NodeId" Then
            UpdateNodeId(statusProvider)
        End If

        If e.PropertyName = "EStopStatus" Then
            _nodes(nodeId).Status = statusProvider.EStopStatus
        End If

        If e.PropertyName = "RequiresFreshness" Then
            _nodes(nodeId).RequiresFreshness = statusProvider.RequiresFreshness
        End If
    End Sub

    ''' <summary>
    ''' Example: a provider moving from 3 to 7 gives node 7 its status and freshness, copies node
    ''' 3's Active and Name to node 7, resets node 3, and re-keys both maps. Add throws if another
    ''' provider already holds the new id.
    ''' </summary>
    Private Sub UpdateNodeId(statusProvider As IShowstopperNodeStatusProvider)
        Dim oldNodeId As Integer = _statusProvidersToNodes(statusProvider)
        Dim newNodeId As Integer = statusProvider.NodeId
        Dim oldNode As ShowstopperNode = _nodes(oldNodeId)
        Dim newNode As ShowstopperNode = _nodes(newNodeId)

        newNode.Status = statusProvider.EStopStatus
        newNode.Active = oldNode.Active
        newNode.Name = oldNode.Name
        newNode.RequiresFreshness = statusProvider.RequiresFreshness
        oldNode.Reset()
        _nodesToStatusProviders.Remove(oldNodeId)
        _nodesToStatusProviders.Add(newNodeId, statusProvider)
        _statusProvidersToNodes(statusProvider) = newNodeId
    End Sub

#Region "AtomicCommands"
    ''' <summary>
    ''' Node i reads field i + 1, because field 0 is the opcode. Missing or unparsable fields give
    ''' Unknown, so that node gets only the freshness check.
    ''' </summary>
    Private Sub ParseOpcode1(responseList As String())
        For i As Integer = 0 To MAX_NODES
            Dim status As Integer
            If _nodesToStatusProviders.ContainsKey(i) Then
                status = _nodesToStatusProviders(i).EStopStatus
            Else
                status = ParseNodeStatus(responseList, i + 1)
            End If

            'Run the node values through freshness
            _nodes(i).CheckFreshness()
            ' Unknown is never assigned from a message or a provider; a node only becomes Unknown
            ' through freshness or Reset.
            If status = ShowstopperNode.ShowstopperNodeStatus.Unknown Then Continue For
            _nodes(i).Status = CType(status, ShowstopperNode.ShowstopperNodeStatus)
        Next
    End Sub

    ''' <summary>
    ''' Example: with {"OP1","1","x","5"}, index 1 gives 1 (Engaged), index 2 fails TryParse and
    ''' index 3 is not a defined status, so both give Unknown, as does index 4, which is past the
    ''' end.
    ''' </summary>
    Private Function ParseNodeStatus(responseList As String(), index As Integer) As Integer
        Dim parsed As Integer
        If responseList Is Nothing OrElse index < 0 OrElse index >= responseList.Length Then
            Return ShowstopperNode.ShowstopperNodeStatus.Unknown
        End If
        If Not Integer.TryParse(responseList(index), parsed) OrElse
           Not [Enum].IsDefined(GetType(ShowstopperNode.ShowstopperNodeStatus), parsed) Then
            Return ShowstopperNode.ShowstopperNodeStatus.Unknown
        End If
        Return parsed
    End Function

#End Region

End Class
