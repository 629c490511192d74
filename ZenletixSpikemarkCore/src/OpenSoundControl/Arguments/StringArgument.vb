Namespace OpenSoundControl.Arguments
''' <summary>
''' OSC Strings are a series of characters followed by a `Null` to mark the end of the string. To ensure that the OSC Message is divisible by 4, enough nulls are appended to the (ASCII) text so that the length is satisfied.
''' </summary>
Public Class StringArgument
    Inherits Argument(Of OSCString)

    Private ReadOnly _nullCharacter As Char = Chr(0)

    Sub New(ByVal d As OSCString)
        Me.Data = d
        RawBytes = {}
    End Sub

    Public Overrides ReadOnly Property TargetType As Char
        Get
            Return Message.STRING_CHAR
        End Get
    End Property

    Private _Data As OSCString

    Public Overrides Property Data As OSCString
        Set(value As OSCString)
            _Data = value
        End Set
        Get
            Return _Data
        End Get
    End Property

    Public Overrides ReadOnly Property EncodedData As Byte()
        Get
            ' No padding is added here because OSCString already terminated and padded the text.
            ' ASCII maps each character to one byte, with '?' for non-ASCII, so the length stays a
            ' multiple of 4.
            Return System.Text.Encoding.ASCII.GetBytes(Me.Data.ToString)
        End Get
    End Property

    ''' <value>Returns the string data with the nulls stripped off.</value>
    Public Overrides ReadOnly Property PrettyJSON As String
        Get
            ' Most strings are not JSON, so the base parse throws. The text before the first null
            ' is returned instead.
            Try
                Return MyBase.PrettyJSON
            Catch ex As Exception
                Return Me.Data.StripNull()
            End Try
        End Get
    End Property
End Class

End Namespace
