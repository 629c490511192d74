Imports System.IO

Namespace PosiStageNet.Chunks

    ''' <summary>
    ''' Data chunk holding three little-endian floats (x, y, z): a tracker's position, speed or
    ''' target position.
    ''' </summary>
    Public Class VectorChunk
        Inherits BaseChunk

        Private ReadOnly _x As Single
        Private ReadOnly _y As Single
        Private ReadOnly _z As Single

        Public Sub New(ByVal cid As UShort, ByVal x As Single, ByVal y As Single, ByVal z As Single)
            MyBase.New(cid)
            _x = x
            _y = y
            _z = z
        End Sub

        Public Overrides ReadOnly Property ChunkSize As Integer
            Get
                Return CHUNK_HEADER_LENGTH + 3 * 4
            End Get
        End Property

        ''' <summary>
        ''' Data chunks can't have children, so this throws an InvalidOperationException.
        ''' </summary>
        Public Overrides Sub AddChild(child As BaseChunk)
            Throw New InvalidOperationException("Data chunks can't have children")
        End Sub

        Public Overrides Function EncodeChunk(stream As MemoryStream) As MemoryStream
            stream.Write(BitConverter.GetBytes(ChunkHeader), 0, CHUNK_HEADER_LENGTH)
            stream.Write(BitConverter.GetBytes(_x), 0, 4)
            stream.Write(BitConverter.GetBytes(_y), 0, 4)
            stream.Write(BitConverter.GetBytes(_z), 0, 4)
            Return stream
        End Function
    End Class

End Namespace
