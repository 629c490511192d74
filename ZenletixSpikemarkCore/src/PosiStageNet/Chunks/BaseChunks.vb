' Encodes two PosiStageNet chunks that hold data and take no children: a name chunk carrying ASCII
' text, and a packet header chunk carrying a timestamp, version bytes, a frame id and a packet
' count. Each chunk reports its encoded length through ChunkSize. Its EncodeChunk writes the base
' ChunkHeader and then its payload at the stream's current position. Both return the same stream
' so calls can be chained.
Imports System.IO
Imports System.Text

Namespace PosiStageNet.Chunks

    ''' <summary>
    ''' Chunk whose payload is the system name; its size grows with the name's length.
    ''' </summary>
    Public Class NameChunk
        Inherits BaseChunk

        Public Sub New(ByVal cid As UShort, ByVal name As String)
            MyBase.New(cid)
            SystemName = name
        End Sub
        Private _SystemName As String

        Public Property SystemName() As String
            Get
                Return _SystemName
            End Get
            Set(value As String)
                _SystemName = value
            End Set
        End Property

        ''' <summary>
        ''' Recomputed from SystemName on each read, so it follows later changes; for example, "Rig"
        ''' gives CHUNK_HEADER_LENGTH + 3.
        ''' </summary>
        Public Overrides ReadOnly Property ChunkSize() As Integer
            Get
                Return CHUNK_HEADER_LENGTH + NameBytes().Length
            End Get
        End Property
        ''' <summary>
        ''' Append a child. Data Chunks can't have children, so this throws an InvalidOperationException.
        ''' </summary>
        ''' <param name="child">Name chunk to be added.</param>
        Public Overrides Sub AddChild(child As BaseChunk)
            Throw New InvalidOperationException("Data chunks can't have children")
        End Sub

        ''' <summary>
        ''' Encode this chunk as per the specs.
        ''' </summary>
        Public Overrides Function EncodeChunk(stream As MemoryStream) As MemoryStream
            ' The stream length before writing is the base for the capacity set below.
            Dim start As Long = stream.Length

            Dim nb As Byte() = NameBytes()
            ' Reserving room up front avoids repeated buffer growth during the two writes.
            stream.Capacity = CInt(start + nb.Length)
            ' The header comes first, then the raw name bytes, with no terminator or padding after
            ' them.
            stream.Write(BitConverter.GetBytes(ChunkHeader), 0, CHUNK_HEADER_LENGTH)
            stream.Write(nb, 0, nb.Length)

            Return stream
        End Function

        Private Function NameBytes() As Byte()
            ' ASCII gives exactly one byte per character, and characters outside ASCII become '?'.
            ' A Nothing name makes GetBytes throw ArgumentNullException, which surfaces from both
            ' ChunkSize and EncodeChunk.
            Return Encoding.ASCII.GetBytes(SystemName)
        End Function
    End Class

    ''' <summary>
    ''' Chunk with a fixed-size payload that leads a packet.
    ''' </summary>
    Public Class PacketHeaderChunk
        Inherits BaseChunk

        Const DEFAULT_FRAME As Byte = 1
        Const DEFAULT_FRAME_COUNT As Byte = 1

        ''' <summary>
        ''' The version bytes always come from the ChunkIds constants, never from the caller;
        ''' frameId and packetCount default to 1.
        ''' </summary>
        Public Sub New(ByVal cid As UShort, ByVal timeStamp As ULong, Optional ByVal frameId As Byte = DEFAULT_FRAME, Optional ByVal packetCount As Byte = DEFAULT_FRAME_COUNT)
            MyBase.New(cid)

            VersionHigh = ChunkIds.HIGH_VERSION
            VersionLow = ChunkIds.LOW_VERSION
            Me.TimeStamp = timeStamp
            Me.FrameId = frameId
            Me.PacketCount = packetCount
        End Sub

        Private _TimeStamp As ULong
        Private _VersionHigh As Byte
        Private _VersionLow As Byte
        Private _FrameId As Byte
        Private _PacketCount As Byte

        Public Property TimeStamp() As ULong
            Get
                Return _TimeStamp
            End Get
            Set(value As ULong)
                _TimeStamp = value
            End Set
        End Property

        Public Property VersionHigh() As Byte
            Get
                Return _VersionHigh
            End Get
            Set(value As Byte)
                _VersionHigh = value
            End Set
        End Property

        Public Property VersionLow() As Byte
            Get
                Return _VersionLow
            End Get
            Set(value As Byte)
                _VersionLow = value
            End Set
        End Property

        Public Property FrameId() As Byte
            Get
                Return _FrameId
            End Get
            Set(value As Byte)
                _FrameId = value
            End Set
        End Property

        Public Property PacketCount() As Byte
            Get
                Return _PacketCount
            End Get
            Set(value As Byte)
                _PacketCount = value
            End Set
        End Property

        ''' <summary>
        ''' The size is fixed, whatever the field values: the header, then 8 bytes of timestamp,
        ''' then four one-byte fields.
        ''' </summary>
        Public Overrides ReadOnly Property ChunkSize() As Integer
            Get
                ' 4 bytes data header 
                ' 8 bytes timeStamp
                Return CHUNK_HEADER_LENGTH + 4 + 8
            End Get
        End Property
        ''' <summary>
        ''' Append a child. Data Chunks can't have children, so this throws an InvalidOperationException.
        ''' </summary>
        ''' <param name="child">Name chunk to be added.</param>
        Public Overrides Sub AddChild(child As BaseChunk)
            Throw New InvalidOperationException("Data chunks can't have children")
        End Sub

        ''' <summary>
        ''' Encode this chunk as per the specs.
        ''' </summary>
        Public Overrides Function EncodeChunk(stream As MemoryStream) As MemoryStream
            Dim start As Long = stream.Length

            ' Capacity covers the whole fixed-size chunk before anything is written.
            stream.Capacity = CInt(start + ChunkSize)

            stream.Write(BitConverter.GetBytes(ChunkHeader), 0, CHUNK_HEADER_LENGTH)

            ' 8 bytes TimeStamp 
            stream.Write(BitConverter.GetBytes(TimeStamp), 0, 8)

            ' Each Byte is widened to Short, and GetBytes then returns two bytes in machine byte
            ' order; only the first is written. On a little-endian machine that first byte is the
            ' value itself, so a FrameId of 5 gives {5, 0} and writes 5. The order is version
            ' high, version low, frame id, packet count.
            stream.Write(BitConverter.GetBytes(CShort(VersionHigh)), 0, 1)
            stream.Write(BitConverter.GetBytes(CShort(VersionLow)), 0, 1)
            stream.Write(BitConverter.GetBytes(CShort(FrameId)), 0, 1)
            stream.Write(BitConverter.GetBytes(CShort(PacketCount)), 0, 1)

            Return stream
        End Function

    End Class

End Namespace
