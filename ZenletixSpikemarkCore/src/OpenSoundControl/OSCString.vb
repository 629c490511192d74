' Wraps text so that it is always null-terminated and padded with nulls to a multiple of 4 bytes,
' the form OSC strings take on the wire. Instances come only from the widening conversion from
' String and from +, and both go through PadString.
Namespace OpenSoundControl
''' <summary>
''' A string that is always terminated by a null and padded with nulls so that its length is divisible by 4.
''' </summary>
Public Class OSCString

    Private ReadOnly _nullCharacter As Char = Chr(0)
    Private _value As String

    Private Sub New(ByVal value As String)
        _value = PadString(value)
    End Sub

    Public Shared Widening Operator CType(ByVal value As String) As OSCString
        Return New OSCString(value)
    End Operator

    ''' <summary>
    ''' Returns the text up to the first null.
    ''' </summary>
    Public Function StripNull() As String
        ' Everything from the first null onward is dropped, so "ab" stored as "ab" plus two nulls
        ' returns "ab".
        Return _value.Split(_nullCharacter)(0)
    End Function

    Public Overrides Function ToString() As String
        Return _value
    End Function

    Public Shared Operator +(ByVal s1 As OSCString, ByVal s2 As OSCString) As OSCString
        ' The two padded values are joined and padded again. "a" + "b" gives a, 3 nulls, b, 3
        ' nulls, then a terminator, which pads to 12 characters; StripNull on the result returns
        ' only "a".
        Dim combined As String = s1._value & s2._value
        Return New OSCString(combined)
    End Operator

    Public Shared Operator =(ByVal s1 As OSCString, ByVal s2 As OSCString) As Boolean
        ' The padded strings are compared. A Nothing operand throws, because ToString is called on
        ' it.
        Return s1.ToString = s2.ToString
    End Operator

    Public Shared Operator <>(ByVal s1 As OSCString, ByVal s2 As OSCString) As Boolean
        Return s1.ToString <> s2.ToString
    End Operator

    Private Function PadString(ByVal s As String) As String
        Dim builder As New System.Text.StringBuilder
        builder.Append(s)
        builder.Append(_nullCharacter)

        Dim terminated As String = builder.ToString
        ' ASCII encoding gives one byte per character, so this is the character count including
        ' the terminator.
        Dim length As Integer = System.Text.Encoding.ASCII.GetBytes(terminated).Length
        length = length Mod 4

        ' Worked example: "hello" plus its null is 6 bytes, 6 Mod 4 = 2, so two more nulls are
        ' added for a total of 8. "abc" plus its null is 4 bytes, so nothing is added.
        Select Case length
            Case 1
                builder.Append(_nullCharacter)
                builder.Append(_nullCharacter)
                builder.Append(_nullCharacter)
            Case 2
                builder.Append(_nullCharacter)
                builder.Append(_nullCharacter)
            Case 3
                builder.Append(_nullCharacter)
        End Select

        Return builder.ToString
    End Function

End Class
End Namespace
