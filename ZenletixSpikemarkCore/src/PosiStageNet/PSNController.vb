Imports System.Collections.Specialized
Imports System.IO

Imports Zenletix.SpikemarkCore.PosiStageNet.Chunks
Imports Zenletix.SpikemarkCore.ShowControlOutput

Namespace PosiStageNet
    ''' <summary>
    ''' Sends the active motor outputs as PosiStageNet trackers: a data packet (positions) every
    ''' update and an info packet (ServerName and tracker names) about once a second.
    ''' </summary>
    Public Class PSNController
        Inherits UDPShowControl.UDPShowControlController

        ''' <summary>
        ''' Minimum gap between info packets, measured in the same units as the tick passed to
        ''' UpdateOutputs.
        ''' </summary>
        Private Const INFO_INTERVAL_MS As Integer = 1000

        ''' <summary>
        ''' Started when the controller is built, so packet timestamps count from construction;
        ''' TimeSpan ticks are 100 ns, and dividing by 10 gives microseconds.
        ''' </summary>
        Private ReadOnly _clock As Stopwatch = Stopwatch.StartNew()
        Private _serverName As String = "PSN Server"
        ''' <summary>
        ''' Shared by the data and info packets of one update, and wraps from 255 back to 0.
        ''' </summary>
        Private _frameId As Byte
        Private _lastInfoTick As Integer
        ''' <summary>
        ''' False until the first info packet goes out, so the very first update always sends one,
        ''' whatever the tick is.
        ''' </summary>
        Private _infoSent As Boolean

        Public Sub New(collection As INotifyCollectionChanged, connection As IShowControlConnection)
            MyBase.New(collection, connection)
        End Sub

        ''' <summary>
        ''' The system name in the info packet.
        ''' </summary>
        Public Property ServerName As String
            Get
                Return _serverName
            End Get
            Set(value As String)
                ' An unchanged name returns early and raises no change notification.
                If value = _serverName Then Exit Property
                _serverName = value
                NotifyPropertyChanged("ServerName")
            End Set
        End Property

        ''' <summary>
        ''' Each new output gets the next free tracker id.
        ''' </summary>
        Protected Overrides Function CreateOutput(stagehand As Stagehand) As BaseStagehandCommunicationOutput
            ' Stagehands that are not motors get no output.
            If Not TypeOf stagehand Is Motor Then Return Nothing
            ' Ids come from the PSN outputs that exist now. The new id is one above the largest,
            ' so freed ids are not reused: existing ids 0, 1 and 4 give 5, and no outputs give 0.
            Dim ids As List(Of UShort) = Outputs.OfType(Of MotorPositionPSNOutput)().Select(Function(o) o.Tracker.ID).ToList()
            Dim trackerId As UShort = If(ids.Count = 0, 0US, CUShort(ids.Max() + 1))
            Dim output As New MotorPositionPSNOutput(stagehand, trackerId)
            output.ShowControlConnection = Connection
            Return output
        End Function

        Protected Overrides Sub UpdateOutputs(tick As Integer)
            ' Every output is updated, even an inactive one, before the list is filtered.
            Dim outputs As List(Of MotorPositionPSNOutput) = Me.Outputs.OfType(Of MotorPositionPSNOutput)().ToList()
            For Each output In outputs
                output.Update(tick)
            Next
            ' Only active outputs appear in either packet, so trackers in the info packet always
            ' match those in the data packet.
            outputs = outputs.Where(Function(o) o.IsActive).ToList()

            ' Microseconds since this controller started.
            Dim timeStamp As ULong = CULng(_clock.Elapsed.Ticks \ 10)
            ' The data packet is queued before any info packet of the same update, and both carry
            ' the same timestamp.
            Connection.AddBytesToQueue(EncodeDataPacket(outputs, timeStamp))
            ' For example, with the last info packet at tick 5000, tick 5999 sends none and tick
            ' 6000 sends one.
            If Not _infoSent OrElse tick - _lastInfoTick >= INFO_INTERVAL_MS Then
                Connection.AddBytesToQueue(EncodeInfoPacket(outputs, timeStamp))
                _lastInfoTick = tick
                _infoSent = True
            End If
            ' Advanced only after both packets are built, so the data and info packets of one
            ' update share a frame id.
            _frameId = CByte((_frameId + 1) Mod 256)
        End Sub

        Private Function EncodeDataPacket(outputs As List(Of MotorPositionPSNOutput), timeStamp As ULong) As Byte()
            ' Nesting is packet, then header, then tracker list, then one list chunk per tracker
            ' keyed by its id, which holds position, speed and target position vectors.
            Dim packet As New ListChunk(ChunkIds.PSN_DATA_PACKET)
            packet.AddChild(New PacketHeaderChunk(ChunkIds.PSN_DATA_PACKET_HEADER, timeStamp, _frameId))
            Dim trackerList As New ListChunk(ChunkIds.PSN_DATA_TRACKER_LIST)
            For Each output In outputs
                Dim t As Tracker = output.Tracker
                Dim trackerChunk As New ListChunk(t.ID)
                trackerChunk.AddChild(New VectorChunk(ChunkIds.PSN_DATA_TRACKER_POS, t.PositionX, t.PositionY, t.PositionZ))
                trackerChunk.AddChild(New VectorChunk(ChunkIds.PSN_DATA_TRACKER_SPEED, t.SpeedX, t.SpeedY, t.SpeedZ))
                trackerChunk.AddChild(New VectorChunk(ChunkIds.PSN_DATA_TRACKER_TRGTPOS, t.TargetPositionX, t.TargetPositionY, t.TargetPositionZ))
                trackerList.AddChild(trackerChunk)
            Next
            packet.AddChild(trackerList)
            ' The chunk tree is written to a fresh stream and returned as a byte array.
            Return packet.EncodeChunk(New MemoryStream()).ToArray()
        End Function

        Private Function EncodeInfoPacket(outputs As List(Of MotorPositionPSNOutput), timeStamp As ULong) As Byte()
            Dim packet As New ListChunk(ChunkIds.PSN_INFO_PACKET)
            packet.AddChild(New PacketHeaderChunk(ChunkIds.PSN_INFO_PACKET_HEADER, timeStamp, _frameId))
            ' The current ServerName is read each time, so a rename shows up in the next info
            ' packet.
            packet.AddChild(New NameChunk(ChunkIds.PSN_INFO_SYSTEM_NAME, ServerName))
            Dim trackerList As New ListChunk(ChunkIds.PSN_INFO_TRACKER_LIST)
            For Each output In outputs
                Dim trackerChunk As New ListChunk(output.Tracker.ID)
                trackerChunk.AddChild(New NameChunk(ChunkIds.PSN_INFO_TRACKER_NAME, output.Tracker.Name))
                trackerList.AddChild(trackerChunk)
            Next
            packet.AddChild(trackerList)
            Return packet.EncodeChunk(New MemoryStream()).ToArray()
        End Function

        Protected Overrides Sub CopySettingsFrom(other As UDPShowControl.UDPShowControlController)
            ' DirectCast throws InvalidCastException if the other controller is not a
            ' PSNController.
            ServerName = DirectCast(other, PSNController).ServerName
        End Sub

        Protected Overrides Sub CopyOutputSettings(source As BaseStagehandCommunicationOutput, target As BaseStagehandCommunicationOutput)
            ' Only Direction is copied; the tracker id is not, so the target keeps its own.
            DirectCast(target, MotorPositionPSNOutput).Direction = DirectCast(source, MotorPositionPSNOutput).Direction
        End Sub

    End Class
End Namespace
