' Saves an amperage sample as Value, TimeStamp, Position and CueNumber elements and rebuilds it
' from the same names, which are case-sensitive in XML. Save stores the value divided by
' MitsubishiConversions.OUTPUT_CURRENT_CONVERSION. Create passes that stored figure unchanged to
' the Amperage constructor.
Namespace Persistence.V2
Public Class AmpsDataMapper : Implements IAmpDataMapper

    Sub Save(writer As System.Xml.XmlWriter, item As Object) Implements IDataMapper.Save
        Dim amp = CType(item, Amperage)
        writer.WriteStartElement("Value")
        writer.WriteValue(amp.Value / MitsubishiConversions.OUTPUT_CURRENT_CONVERSION)
        writer.WriteEndElement()

        writer.WriteStartElement("TimeStamp")
        writer.WriteValue(amp.TimeStamp)
        writer.WriteEndElement()

        writer.WriteStartElement("Position")
        writer.WriteValue(amp.Position)
        writer.WriteEndElement()

        writer.WriteStartElement("CueNumber")
        writer.WriteValue(amp.CueNumber)
        writer.WriteEndElement()

    End Sub

    Function Load(e As XElement) As Amperage Implements IAmpDataMapper.Load
        Return CType(Create(e), Amperage)
    End Function


    Private Function Create(e As XElement, Optional owner As Object = Nothing) As Object Implements IDataMapper.Create
        Dim [value] As Double = 0
        Dim timestamp As String = ""
        Dim cueNumber As Integer = 0
        Dim position As Integer = 0

        ' Elements are matched by name, not position, so Position and CueNumber may appear in
        ' either order.
        XMLHelper.ParseDouble([value], e.Elements(XName.Get("Value", "")).Value)
        XMLHelper.ParseString(timestamp, e.Elements(XName.Get("TimeStamp", "")).Value)
        XMLHelper.ParseInteger(cueNumber, e.Elements(XName.Get("CueNumber", "")).Value)
        XMLHelper.ParseInteger(position, e.Elements(XName.Get("Position", "")).Value)

        ' DateTime.Parse throws FormatException on timestamp text it cannot read, and nothing here
        ' catches it.
        Return New Amperage([value], DateTime.Parse(timestamp), position, cueNumber)

    End Function
End Class
End Namespace
