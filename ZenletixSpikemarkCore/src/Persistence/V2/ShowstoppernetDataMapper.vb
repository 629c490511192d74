' Saves a ShowstopperNet's connection address, whether its connection is currently Connected, and
' its hold-to-run flag inside a config element. Create reads the same three values back but builds
' no ShowstopperNet; it returns an anonymous object with Address, IsHoldToRun and IsRunning, which
' callers must read by late binding.
Imports Zenletix.SpikemarkCore.Persistence.V2

Namespace Persistence.V2

    Public Class ShowstoppernetDataMapper
        Implements IDataMapper

#Region " IDataMapper implementation "

#Region " Save "
        Public Sub Save(ByVal writer As System.Xml.XmlWriter, ByVal item As Object) Implements IDataMapper.Save

            Dim s As ShowstopperNet.ShowstopperNet = CType(item, ShowstopperNet.ShowstopperNet)

            writer.WriteStartElement("config")

            writer.WriteStartElement("address")

            ' An unset address is written as an empty string, so the element always has a value.
            Dim addr As String = If(s.Connection.Address Is Nothing, "", s.Connection.Address.ToString)
            writer.WriteValue(addr)

            writer.WriteEndElement()

            writer.WriteStartElement("connectionStatus")

            writer.WriteValue(s.Connection.Status.Equals(ConnectionState.Connected))

            writer.WriteEndElement()

            writer.WriteStartElement("holdToRun")

            writer.WriteValue(s.IsHTR)

            writer.WriteEndElement()

            writer.WriteEndElement()


        End Sub
#End Region

#Region " Create "
        Public Function Create(e As System.Xml.Linq.XElement, Optional owner As Object = Nothing) As Object Implements IDataMapper.Create

            ' Descendants finds config at any depth; when several match, the VB Value property
            ' returns the first matching child's value.
            Dim conElements As IEnumerable(Of XElement) = e.Descendants(XName.Get("config"))

            Dim address As String
            Dim running As Boolean
            ' The hold-to-run flag starts as True before the saved value is parsed onto it.
            Dim isHTR As Boolean = True

            ParseString(address, conElements.Elements(XName.Get("address")).Value)
            ParseBoolean(running, conElements.Elements(XName.Get("connectionStatus")).Value)
            ParseBoolean(isHTR, conElements.Elements(XName.Get("holdToRun")).Value)

            Return New With {.Address = address, .IsHoldToRun = isHTR, .IsRunning = running}

        End Function
#End Region

#End Region

    End Class

End Namespace
