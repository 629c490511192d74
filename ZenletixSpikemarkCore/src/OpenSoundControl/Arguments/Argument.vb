Imports Newtonsoft.Json.Linq

Namespace OpenSoundControl.Arguments
''' <summary>
''' OSC arguments encode information into data types.
''' </summary>
''' <remarks>Type tags for standard OSC arguments are defined in the OSC 1.0 specification.</remarks>
Public MustInherit Class Argument(Of T)

    Public MustOverride ReadOnly Property TargetType As Char

    Public MustOverride Property Data As T

    Public MustOverride ReadOnly Property EncodedData As Byte()
    Public Overridable ReadOnly Property PrettyJSON As String
        Get
            ' Throws when the text of Data is not valid JSON. StringArgument catches this and
            ' falls back to plain text.
            Return JToken.Parse(Data.ToString()).ToString(Newtonsoft.Json.Formatting.Indented)
        End Get
    End Property

    Public Overridable Property RawBytes As Byte()

    Public Overrides Function ToString() As String
        ' For example, an integer argument holding 5 gives ",i 5".
        Return "," & TargetType & " " & Data.ToString
    End Function

End Class
End Namespace
