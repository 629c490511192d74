' Holds a Single and encodes it as the 4-byte big-endian form OSC expects.
Namespace OpenSoundControl.Arguments
''' <summary>
''' OSC Floats are 32-bit big-endian "ieee 754 floating point numbers".
''' </summary>
Public Class FloatArgument
    Inherits Argument(Of Single)

    Sub New(ByVal d As Single)
        Me.Data = d
        RawBytes = {}
    End Sub

    Public Overrides ReadOnly Property TargetType As Char
        Get
            Return Message.FLOAT_CHAR
        End Get
    End Property

    Private _Data As Single

    Public Overrides Property Data As Single
        Set(value As Single)
            _Data = value
        End Set
        Get
            Return _Data
        End Get
    End Property

    Public Overrides ReadOnly Property EncodedData As Byte()
        Get
            ' BitConverter emits machine byte order, and reversing turns little-endian into
            ' big-endian: 1.0 gives 00 00 80 3F, which becomes 3F 80 00 00.
            Return BitConverter.GetBytes(Me.Data).Reverse.ToArray
        End Get
    End Property

End Class

End Namespace
