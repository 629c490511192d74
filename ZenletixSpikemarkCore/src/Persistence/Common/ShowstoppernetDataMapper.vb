' Stores the ShowstopperNet controller's address, whether it is connected and its hold-to-run flag
' inside a config element. Create reads these back as plain values and does not build a live
' controller.
Imports System.Xml
Imports System.Xml.Linq
Imports Zenletix.SpikemarkCore.ShowstopperNet

Namespace Persistence.Common
Public Class ShowstoppernetDataMapper
    Implements IDataMapper

    Public Sub Save(writer As XmlWriter, item As Object) Implements IDataMapper.Save
        Dim controller As ShowstopperNet.ShowstopperNet = DirectCast(item, ShowstopperNet.ShowstopperNet)
        writer.WriteStartElement("config")

        writer.WriteStartElement("address")
        Dim addr As String
        If controller.Connection.Address IsNot Nothing Then
            addr = controller.Connection.Address.ToString()
        Else
            addr = ""
        End If
        writer.WriteValue(addr)
        writer.WriteEndElement()

        writer.WriteStartElement("connectionStatus")
        ' Only the Connected state is written as true; every other connection state is saved as
        ' false.
        writer.WriteValue(controller.Connection.Status.Equals(ConnectionState.Connected))
        writer.WriteEndElement()

        writer.WriteStartElement("holdToRun")
        writer.WriteValue(controller.IsHTR)
        writer.WriteEndElement()

        writer.WriteEndElement()
    End Sub

    Public Function Create(e As XElement, Optional owner As Object = Nothing) As Object Implements IDataMapper.Create
        Dim cfgE As IEnumerable(Of XElement) = e.Descendants(XName.Get("config", ""))

        Dim addr As String = ""
        Dim connectionStatus As Boolean
        ' Hold-to-run starts at True before the file value is parsed into it.
        Dim htr As Boolean = True

        ParseString(addr, cfgE.Elements(XName.Get("address", "")).Value)
        ParseBoolean(connectionStatus, cfgE.Elements(XName.Get("connectionStatus", "")).Value)
        ParseBoolean(htr, cfgE.Elements(XName.Get("holdToRun", "")).Value)

        ' Returns an anonymous object with address, htr and wasConnected members, so a caller must
        ' read these late-bound instead of receiving a controller.
        Return New With {.address = addr, .htr = htr, .wasConnected = connectionStatus}
    End Function
End Class
End Namespace
