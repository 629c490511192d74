' Holds an Integer and encodes it as 4 big-endian bytes for OSC.
Namespace OpenSoundControl.Arguments
''' <summary>
''' OSC Integers are 32-bit big-endian two's complement integers.
''' </summary>
Public Class IntegerArgument
    Inherits Argument(Of Integer)

    Sub New(ByVal d As Integer)
        Me.Data = d
        RawBytes = {}
    End Sub

    Public Overrides ReadOnly Property TargetType As Char
        Get
            Return Message.INT_CHAR
        End Get
    End Property

    Private _Data As Integer

    Public Overrides Property Data As Integer
        Set(value As Integer)
            _Data = value
        End Set
        Get
            Return _Data
        End Get
    End Property

    Public Overrides ReadOnly Property EncodedData As Byte()
        Get
            ' Reversing BitConverter's little-endian output gives network order, so 1 becomes 00
            ' 00 00 01 and -1 stays FF FF FF FF.
            Return BitConverter.GetBytes(Me.Data).Reverse.ToArray
        End Get
    End Property
End Class

End Namespace
