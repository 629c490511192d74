' Writes the web server's address, port and pendant IP as XML, and restores the port and pendant
' IP onto the shared WebServer instance.
Imports System.Xml
Imports System.Xml.Linq
Imports Zenletix.SpikemarkCore

Public Class WebServerPersistence
    Implements ISettings

    Public Sub Save(writer As XmlWriter) Implements ISettings.Save
        writer.WriteStartElement("serverIP")
        writer.WriteValue(WebServer.Instance.LocalAddress)
        writer.WriteEndElement()
        writer.WriteStartElement("serverPort")
        writer.WriteValue(WebServer.Instance.LocalPort)
        writer.WriteEndElement()
        writer.WriteStartElement("pendantIP")
        writer.WriteValue(WebServer.Instance.Pendant.PendantIP)
        writer.WriteEndElement()
    End Sub

    Public Sub Load(doc As XDocument) Implements ISettings.Load
        Dim serverPort = doc.Descendants(XName.Get("serverPort", ""))
        ' Descendants matches elements with no namespace anywhere in the document. Value takes the
        ' first match's text, and CInt throws if that text is not a number.
        If serverPort IsNot Nothing AndAlso serverPort.Any() Then WebServer.Instance.LocalPort = CInt(serverPort.Value)

        Dim pendantIP = doc.Descendants(XName.Get("pendantIP", ""))
        If pendantIP IsNot Nothing AndAlso pendantIP.Any() Then WebServer.Instance.Pendant.PendantIP = pendantIP.Value
    End Sub
End Class
