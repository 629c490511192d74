Imports System.IO

Namespace PosiStageNet.Chunks

    ''' <summary>
    ''' A PosiStageNet chunk: a 4-byte little-endian header (16-bit id, 15-bit data length, 1-bit
    ''' "has subchunks" flag) followed by its data, which is either raw fields or child chunks.
    ''' </summary>
    Public MustInherit Class BaseChunk

        Public Const CHUNK_HEADER_LENGTH As Integer = 4

        Private Const DATA_LENGTH_MASK As UInteger = &H7FFFUI
        Private Const HAS_SUBCHUNKS_FLAG As UInteger = &H80000000UI

        Public Sub New(ByVal cid As UShort)
            ChunkId = cid
        End Sub

        Public ReadOnly Property ChunkId As UShort

        ''' <summary>
        ''' Bytes of the whole chunk, header included.
        ''' </summary>
        Public MustOverride ReadOnly Property ChunkSize As Integer

        ''' <summary>
        ''' True for chunks whose data is child chunks.
        ''' </summary>
        Protected Overridable ReadOnly Property HasSubchunks As Boolean
            Get
                Return False
            End Get
        End Property

        ''' <summary>
        ''' The header as one 32-bit value, to be written little-endian.
        ''' </summary>
        Public ReadOnly Property ChunkHeader As UInteger
            Get
                Dim header As UInteger = ChunkId Or ((CUInt(ChunkSize - CHUNK_HEADER_LENGTH) And DATA_LENGTH_MASK) << 16)
                If HasSubchunks Then header = header Or HAS_SUBCHUNKS_FLAG
                Return header
            End Get
        End Property

        Public MustOverride Sub AddChild(child As BaseChunk)

        ''' <summary>
        ''' Appends the encoded chunk to the stream and returns the stream.
        ''' </summary>
        Public MustOverride Function EncodeChunk(stream As MemoryStream) As MemoryStream

    End Class

End Namespace
