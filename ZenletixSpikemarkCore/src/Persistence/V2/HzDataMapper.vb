' Saves and restores a Hertz sample as four child elements: Value, TimeStamp, Position and
' CueNumber. On save, Value is divided by MitsubishiConversions.OUTPUT_FREQUECY_CONVERSION, while
' Create passes the stored number to the Hertz constructor as read.
Imports System.Xml
Imports System.Xml.Linq

Namespace Persistence.V2
    Public Class HzDataMapper
        Implements IHzDataMapper

        Public Sub Save(ByVal writer As XmlWriter, ByVal item As Object) Implements IHzDataMapper.Save
            Dim hz As Hertz = DirectCast(item, Hertz)
            writer.WriteStartElement("Value")
            writer.WriteValue(hz.Value / MitsubishiConversions.OUTPUT_FREQUECY_CONVERSION)
            writer.WriteEndElement()

            writer.WriteStartElement("TimeStamp")
            writer.WriteValue(hz.TimeStamp)
            writer.WriteEndElement()

            writer.WriteStartElement("Position")
            writer.WriteValue(hz.Position)
            writer.WriteEndElement()

            writer.WriteStartElement("CueNumber")
            writer.WriteValue(hz.CueNumber)
            writer.WriteEndElement()
        End Sub
        Public Function Load(e As XElement) As Hertz Implements IHzDataMapper.Load
            Return DirectCast(Create(e), Hertz)
        End Function
        Private Function Create(e As XElement, Optional owner As Object = Nothing) As Object Implements IDataMapper.Create
            Dim value As Double = 0
            Dim timeSTamp As String = ""
            Dim position As Integer = 0
            Dim cueNumber As Integer = 0
            XMLHelper.ParseDouble(value, e.Elements("Value").Value)
            XMLHelper.ParseString(timeSTamp, e.Elements("TimeStamp").Value)
            XMLHelper.ParseInteger(position, e.Elements("Position").Value)
            XMLHelper.ParseInteger(cueNumber, e.Elements("CueNumber").Value)

            ' Date.Parse uses the current culture and throws FormatException on text it can't read
            ' as a date.
            Return New Hertz(value, Date.Parse(timeSTamp), position, cueNumber)
        End Function

    End Class
End Namespace
