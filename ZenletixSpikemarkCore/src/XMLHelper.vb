Imports System.Globalization
Imports System.Runtime.CompilerServices
Imports System.Windows.Media.Media3D
Imports System.Xml

''' <summary>
''' Reads the text of saved XML elements into typed values and writes simple elements. Each Parse
''' method leaves the target as it was when the text is Nothing (the element is absent) or cannot
''' be read, so the caller's default stays in place.
''' </summary>
Public Module XMLHelper

    ''' <summary>
    ''' Reads a number written by XmlWriter.WriteValue or by ToString in the invariant culture.
    ''' </summary>
    <Extension()>
    Public Sub ParseDouble(ByRef target As Double, value As String)
        Dim result As Double
        If TryParseDouble(value, result) Then
            target = result
        End If
    End Sub

    Public Sub ParseSingle(ByRef target As Single, value As String)
        Dim result As Double
        If TryParseDouble(value, result) Then
            target = CSng(result)
        End If
    End Sub

    Public Sub ParseInteger(ByRef target As Integer, value As String)
        Dim result As Integer
        If value IsNot Nothing AndAlso Integer.TryParse(value.Trim(), NumberStyles.Integer, CultureInfo.InvariantCulture, result) Then
            target = result
        End If
    End Sub

    ''' <summary>
    ''' Takes the text as it is, an empty element giving an empty string.
    ''' </summary>
    Public Sub ParseString(ByRef target As String, value As String)
        If value IsNot Nothing Then
            target = value
        End If
    End Sub

    ''' <summary>
    ''' Reads "true"/"false" in any case, and the "1"/"0" that XML also allows.
    ''' </summary>
    Public Sub ParseBoolean(ByRef target As Boolean, value As String)
        If value Is Nothing Then Return
        Dim result As Boolean
        Dim text = value.Trim()
        If Boolean.TryParse(text, result) Then
            target = result
        ElseIf text = "1" Then
            target = True
        ElseIf text = "0" Then
            target = False
        End If
    End Sub

    Public Sub ParseGUID(ByRef target As Guid, value As String)
        Dim result As Guid
        If value IsNot Nothing AndAlso Guid.TryParse(value.Trim(), result) Then
            target = result
        End If
    End Sub

    ''' <summary>
    ''' Reads an enum member saved by name or by number. The target comes in boxed, so its
    ''' current value tells the enum type; a target that holds no enum is left as it is.
    ''' </summary>
    Public Sub ParseEnum(ByRef target As Object, value As String)
        If value Is Nothing OrElse target Is Nothing OrElse Not target.GetType().IsEnum Then Return
        Try
            target = [Enum].Parse(target.GetType(), value.Trim(), True)
        Catch ex As ArgumentException
        Catch ex As OverflowException
        End Try
    End Sub

    ''' <summary>
    ''' Reads the Base64 text XmlWriter.WriteBase64 writes.
    ''' </summary>
    Public Sub ParseByteArray(ByRef target As Byte(), value As String)
        If value Is Nothing Then Return
        Try
            target = Convert.FromBase64String(value.Trim())
        Catch ex As FormatException
        End Try
    End Sub

    ''' <summary>
    ''' Reads the text Vector3D.ToString writes ("x,y,z").
    ''' </summary>
    Public Sub ParseVector3D(ByRef target As Vector3D, value As String)
        If String.IsNullOrWhiteSpace(value) Then Return
        Try
            target = Vector3D.Parse(value.Trim())
        Catch ex As FormatException
        Catch ex As InvalidOperationException
        End Try
    End Sub

    ''' <summary>
    ''' Writes &lt;name&gt;value&lt;/name&gt;; a Nothing value gives an empty element.
    ''' </summary>
    Public Sub WriteElement(writer As XmlWriter, name As String, value As Object)
        writer.WriteStartElement(name)
        If value IsNot Nothing Then
            writer.WriteValue(value)
        End If
        writer.WriteEndElement()
    End Sub

    Private Function TryParseDouble(value As String, ByRef result As Double) As Boolean
        If value Is Nothing Then Return False
        Dim text = value.Trim()
        If Double.TryParse(text, NumberStyles.Float Or NumberStyles.AllowThousands, CultureInfo.InvariantCulture, result) Then
            Return True
        End If
        ' XmlWriter writes infinities as INF and -INF.
        Try
            result = XmlConvert.ToDouble(text)
            Return True
        Catch ex As FormatException
            Return False
        Catch ex As OverflowException
            Return False
        End Try
    End Function

End Module
