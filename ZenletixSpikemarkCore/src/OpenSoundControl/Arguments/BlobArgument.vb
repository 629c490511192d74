Namespace OpenSoundControl.Arguments
''' <summary>
''' OSC Blobs are formatted with a 32-bit integer at the start that states the size. Everything after that is a series of bytes. After that, there are enough null bytes to align the message length to be divisible by 4.
''' </summary>
Public Class BlobArgument
    Inherits Argument(Of Byte())

    Sub New(ByVal d As Byte())
        Me.Data = d
        RawBytes = {}
    End Sub

    Public Overrides ReadOnly Property TargetType As Char
        Get
            Return Message.BLOB_CHAR
        End Get
    End Property

    Private _Data As Byte()

    Public Overrides Property Data As Byte()
        Set(value As Byte())
            _Data = value
        End Set
        Get
            Return _Data
        End Get
    End Property

    ReadOnly _zeroByteArray As Byte() = {0}
    Public Overrides ReadOnly Property EncodedData As Byte()
        Get
            Dim output As Byte()

            ' The 4-byte size prefix comes from BitConverter, reversed to big-endian as done
            ' by the integer and float arguments.
            output = BitConverter.GetBytes(Me.Data.Length)
            If BitConverter.IsLittleEndian Then Array.Reverse(output)
            output = output.Concat(Me.Data).ToArray

            ' Worked example: 5 data bytes give 4 + 5 = 9, and 9 Mod 4 = 1, so three nulls are
            ' added for 12 bytes. An empty blob stays at 4 bytes. A Data of Nothing throws on
            ' Length.
            Select Case output.Length Mod 4
                Case 1
                    output = output.Concat(_zeroByteArray).ToArray
                    output = output.Concat(_zeroByteArray).ToArray
                    output = output.Concat(_zeroByteArray).ToArray
                Case 2
                    output = output.Concat(_zeroByteArray).ToArray
                    output = output.Concat(_zeroByteArray).ToArray
                Case 3
                    output = output.Concat(_zeroByteArray).ToArray
            End Select

            Return output
        End Get
    End Property
End Class

End Namespace
