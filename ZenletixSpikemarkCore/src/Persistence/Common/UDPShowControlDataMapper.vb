' Writes a UDP show-control controller's connection settings, output pattern and stagehand outputs
' to XML, and rebuilds a controller from that XML. Save emits a connection block followed by one
' motor-output element per output, and Create reads those element names back. Show must be set
' before Load, because Create uses its stagehand list to build the controller and to map each
' saved id back to a stagehand.
Imports System.Net
Imports System.Xml.Linq
Imports Zenletix.SpikemarkCore.ShowControlOutput
Imports Zenletix.SpikemarkCore.UDPShowControl
Imports System.Xml

Namespace Persistence.Common
Public Class UDPShowControlDataMapper
    Implements IUDPShowControlDataMapper

    Public Property Show As Show Implements IUDPShowControlDataMapper.Show

    ' Save
    Public Sub Save(writer As XmlWriter, item As Object) Implements IDataMapper.Save
        Dim controller = DirectCast(item, UDPShowControlController)

        writer.WriteStartElement("connection")
        writer.WriteStartElement("address")
        Dim addr As String
        ' A missing remote address is saved as an empty string. IPAddress.Parse rejects that on
        ' load, which leaves the default endpoint in place.
        If controller.Connection.RemoteAddress IsNot Nothing Then
            addr = controller.Connection.RemoteAddress.ToString()
        Else
            addr = ""
        End If
        writer.WriteValue(addr)
        writer.WriteEndElement()
        writer.WriteStartElement("port")
        writer.WriteValue(controller.Connection.Port)
        writer.WriteEndElement()
        writer.WriteStartElement("updateIntervalMS")
        writer.WriteValue(controller.UpdateDataIntervalMs)
        writer.WriteEndElement()
        writer.WriteStartElement("isSending")
        writer.WriteValue(controller.Connection.IsSending)
        writer.WriteEndElement()
        writer.WriteStartElement("pattern")
        ' The output pattern is stored inside the connection block and is restored alongside the
        ' interval.
        writer.WriteValue(controller.OutputPattern)
        writer.WriteEndElement()
        writer.WriteEndElement()

        For Each out In controller.Outputs.ToList()
            ' Outputs are saved through the base output type, so only the stagehand id, name and
            ' active flag are kept.
            Dim posOut As BaseStagehandCommunicationOutput = DirectCast(out, BaseStagehandCommunicationOutput)
            writer.WriteStartElement("motor-output")
            writer.WriteStartElement("id")
            writer.WriteValue(posOut.Stagehand.ID.ToString())
            writer.WriteEndElement()

            writer.WriteStartElement("name")
            writer.WriteValue(posOut.OutputName)
            writer.WriteEndElement()
            writer.WriteStartElement("active")
            writer.WriteValue(posOut.IsActive)
            writer.WriteEndElement()
            writer.WriteEndElement()
        Next
    End Sub

    ' Load
    Public Function Load(e As XElement) As UDPShowControlController Implements IUDPShowControlDataMapper.Load
        Return DirectCast(Create(e), UDPShowControlController)
    End Function

    Private Function Create(e As XElement, Optional owner As Object = Nothing) As Object Implements IDataMapper.Create
        ' These defaults apply when the file lacks a connection block or its address fails to
        ' parse.
        Dim controller = New UDPShowControlController(Show.Stagehands,
                                           New UDPShowControlConnection("127.0.0.1", 7878))

        ' Connection Information
        Dim connectionE As IEnumerable(Of XElement) = e.Descendants(XName.Get("connection", ""))
        ' Only the first connection element at any depth below e is used.
        If connectionE.Count > 0 Then
            Dim CE As XElement = connectionE.First()

            Dim addr As String = ""
            ParseString(addr, CE.Elements(XName.Get("address", "")).Value)
            ' A bad address throws before the port is read, so both keep their defaults and only a
            ' warning is logged.
            Try
                controller.Connection.RemoteAddress = IPAddress.Parse(addr)
                ParseInteger(controller.Connection.Port, CE.Elements(XName.Get("port", "")).Value)
            Catch ex As FormatException
                ZENLETIX.Logging.ActivityLog.LogWarn(
                    Me,
                    "Unable to parse UDP Show Control remote address and port while reading file.")
            End Try
            ParseInteger(controller.UpdateDataIntervalMs, CE.Elements(XName.Get("updateIntervalMS", "")).Value)
            ParseString(controller.OutputPattern, CE.Elements(XName.Get("pattern", "")).Value)

            Dim isSending As Boolean
            ParseBoolean(isSending, CE.Elements(XName.Get("isSending", "")).Value)
            ' Sending starts last, after the endpoint, interval and pattern have been loaded.
            If isSending Then
                controller.Connection.StartSendingMessages()
            End If
        End If

        ' Outputs
        Dim outputsE As IEnumerable(Of XElement) = e.Descendants(XName.Get("motor-output", ""))

        Dim ID As Guid
        Dim name As String
        For Each oE As XElement In outputsE

            ParseGUID(ID, oE.Elements(XName.Get("id", "")).Value)
            ParseString(name, oE.Elements(XName.Get("name", "")).Value)

            ' Outputs whose stagehand id is unknown to the show are skipped.
            Dim st As Stagehand = Show.Stagehands.GetById(ID)
            If st IsNot Nothing Then
                ' Returns the existing or new output for this stagehand under the saved name, and
                ' its active flag is then set from the file.
                Dim mout As BaseStagehandCommunicationOutput = controller.InsertOrRenameOutput(st, name)
                ParseBoolean(mout.IsActive, oE.Elements(XName.Get("active", "")).Value)
            End If

        Next

        Return controller
    End Function
End Class
End Namespace
