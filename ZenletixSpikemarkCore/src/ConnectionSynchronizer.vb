' Holds back a message until every active motor's connection has reported that it is synchronized.
' Each connection in motor.Motors has an entry with its motor and a synced flag. The entries
' follow the collection's change events and each motor's Connection property. A send call starts
' sync on each active connection, clears its flag and caches the message. ConnectionSynchronized
' events set the flags again. Each connection pulls its text through the GetSyncedMessage
' delegate, which returns Nothing until every entry passes.
Imports Zenletix.SpikemarkCore.Connections
Imports Zenletix.SpikemarkCore.Models
Imports System.ComponentModel

Public Class ConnectionSynchronizerDictValue

    Public Sub New(m As Motor)
        Me.Motor = m
        Me.IsSynchronized = False
    End Sub

    Public Property Motor As Motor

    Public Property IsSynchronized As Boolean

    ''' <summary>
    ''' True when the motor is inactive or its connection has synchronized, so inactive motors never
    ''' hold back a send; only an active, unsynchronized motor makes it False.
    ''' </summary>
    Public Function IsSyncedAndActive() As Boolean
        Return Not (Me.Motor.Active) OrElse (Me.IsSynchronized)
    End Function
End Class

Public Class ConnectionSynchronizer

    Public Sub New(motor As Motor)
        ' The dictionary is keyed by connection, so two motors sharing one connection make
        ' Dictionary.Add throw in MotorAddedToCollection.
        Me._syncs = New Dictionary(Of IConnection, ConnectionSynchronizerDictValue)()
        For Each m As Motor In motor.Motors
            Me.MotorAddedToCollection(m)
        Next

        ' Existing motors are registered before subscribing; _motor is read only by
        ' RebuildSyncsDict, which runs from events after construction.
        AddHandler motor.Motors.CollectionChanged, AddressOf HandleMotorsCollectionChanged
        Me._motor = motor
    End Sub

    Private _syncs As Dictionary(Of IConnection, ConnectionSynchronizerDictValue)
    Private _cachedMsgDict As Dictionary(Of IConnection, String)
    Private _cachedMsg As String
    Private _motor As Motor
    ''' <summary>
    ''' Picks the cache GetSyncedMessage answers from: _cachedMsg when True, _cachedMsgDict when
    ''' False.
    ''' </summary>
    Private _isSameMsgForAll As Boolean = False

    Public Sub SendSynchronizedMessage(msg As Dictionary(Of IConnection, String))
        ' ToList takes a snapshot of the values before the loop. Only active motors are reset, so
        ' inactive ones keep passing the check in GetSyncedMessage.
        For Each dv As ConnectionSynchronizerDictValue In Me._syncs.Values.ToList()
            If dv.Motor.Active Then
                ' this = not active if everybody already synced
                dv.Motor.Connection.InitiateMultiConnectionSync()
                Me._syncs(dv.Motor.Connection).IsSynchronized = False
            End If
        Next

        ' The caller's dictionary is stored as it is, so each connection that later asks must have
        ' a key in it or the lookup in GetSyncedMessage throws.
        Me._cachedMsgDict = msg
        Me._isSameMsgForAll = False
    End Sub

    Public Sub SendSameSynchronizedMessageToAll(msg As String)
        For Each dv As ConnectionSynchronizerDictValue In Me._syncs.Values.ToList()
            If dv.Motor.Active Then
                ' this = not active if everybody already synced
                dv.Motor.Connection.InitiateMultiConnectionSync()
                Me._syncs(dv.Motor.Connection).IsSynchronized = False
            End If
        Next

        Me._cachedMsg = msg
        Me._isSameMsgForAll = True
    End Sub

    Public Function GetSyncedMessage(con As IConnection) As String
        ' Suppose motor A is active and synced and motor B is inactive: every entry passes and the
        ' message is returned. If A were active but not yet synced, every caller would get
        ' Nothing.
        If Not (Me._syncs.All(Function(kvp) kvp.Value.IsSyncedAndActive())) Then Return Nothing

        If Me._isSameMsgForAll Then Return Me._cachedMsg

        Return Me._cachedMsgDict(con)
    End Function

    Private Sub HandleConnectionSynchronized(sender As Object)
        Dim con As IConnection = TryCast(sender, IConnection)
        If con IsNot Nothing Then
            ' The sender must be a key in _syncs; this flag is what GetSyncedMessage waits for.
            Me._syncs(con).IsSynchronized = True
        End If
    End Sub

    Private Sub HandleMotorsCollectionChanged(sender As Object, e As System.Collections.Specialized.NotifyCollectionChangedEventArgs)
        ' Add and Remove update the dictionary. Replace and Reset (which gives no OldItems)
        ' rebuild it from motor.Motors. Move leaves it unchanged.
        If e.Action = System.Collections.Specialized.NotifyCollectionChangedAction.Add Then
            For Each m As Object In e.NewItems
                Me.MotorAddedToCollection(CType(m, Motor))
            Next
        ElseIf e.Action = System.Collections.Specialized.NotifyCollectionChangedAction.Remove Then
            For Each m As Object In e.OldItems
                Me.MotorRemovedFromCollection(CType(m, Motor))
            Next
        ElseIf e.Action = System.Collections.Specialized.NotifyCollectionChangedAction.Replace OrElse e.Action = System.Collections.Specialized.NotifyCollectionChangedAction.Reset Then
            Me.RebuildSyncsDict()
        End If
    End Sub

    Private Sub MotorAddedToCollection(m As Motor)
        ' Registers GetSyncedMessage with the connection so it can fetch its text once all entries
        ' pass.
        m.Connection.SetSyncDelegate(AddressOf Me.GetSyncedMessage)
        Me._syncs.Add(m.Connection, New ConnectionSynchronizerDictValue(m))
        AddHandler m.Connection.ConnectionSynchronized, AddressOf Me.HandleConnectionSynchronized
        AddHandler m.PropertyChanged, AddressOf HandleMotorPropertyChanged
    End Sub

    Private Sub MotorRemovedFromCollection(m As Motor)
        ' Handlers are detached through m.Connection, so this relies on the motor still holding
        ' the connection it had when it was added.
        Me._syncs.Remove(m.Connection)
        RemoveHandler m.Connection.ConnectionSynchronized, AddressOf Me.HandleConnectionSynchronized
        RemoveHandler m.PropertyChanged, AddressOf HandleMotorPropertyChanged
    End Sub

    Private Sub RebuildSyncsDict()
        For Each dv As ConnectionSynchronizerDictValue In Me._syncs.Values.ToList()
            RemoveHandler dv.Motor.Connection.ConnectionSynchronized, AddressOf Me.HandleConnectionSynchronized
            RemoveHandler dv.Motor.PropertyChanged, AddressOf HandleMotorPropertyChanged
        Next

        ' Clearing only after detaching keeps old connections from setting flags in the new
        ' entries; every rebuilt entry starts with IsSynchronized False.
        Me._syncs.Clear()

        For Each m As Motor In Me._motor.Motors
            Me.MotorAddedToCollection(m)
        Next
    End Sub

    Private Sub HandleMotorPropertyChanged(sender As Object, e As PropertyChangedEventArgs)
        ' HACK: Should not need to rebuild when connection is replaced.
        If e.PropertyName = "Connection" Then
            Me.RebuildSyncsDict()
        End If
    End Sub
End Class
