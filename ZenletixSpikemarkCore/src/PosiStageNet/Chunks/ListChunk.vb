Imports System.IO

Namespace PosiStageNet.Chunks

    ''' <summary>
    ''' A chunk whose data is its child chunks, in the order they were added: a packet, a tracker
    ''' list or one tracker.
    ''' </summary>
    Public Class ListChunk
        Inherits BaseChunk

        Private ReadOnly _children As New List(Of BaseChunk)

        Public Sub New(ByVal cid As UShort)
            MyBase.New(cid)
        End Sub

        Public Overrides ReadOnly Property ChunkSize As Integer
            Get
                Return CHUNK_HEADER_LENGTH + _children.Sum(Function(c) c.ChunkSize)
            End Get
        End Property

        Protected Overrides ReadOnly Property HasSubchunks As Boolean
            Get
                Return True
            End Get
        End Property

        Public Overrides Sub AddChild(child As BaseChunk)
            _children.Add(child)
        End Sub

        Public Overrides Function EncodeChunk(stream As MemoryStream) As MemoryStream
            stream.Write(BitConverter.GetBytes(ChunkHeader), 0, CHUNK_HEADER_LENGTH)
            For Each child In _children
                child.EncodeChunk(stream)
            Next
            Return stream
        End Function
    End Class

End Namespace
