' Writes a PSN controller's connection settings, server name and motor outputs to XML, and
' rebuilds a controller from that XML. Save emits a psnConnection block, then a serverName
' element, then one motor-output element per output. Create reads the same element names back. The
' Show property must be set before Load, because Create takes its stagehand list both to build the
' controller and to resolve each saved output id back to a stagehand.
Imports System.Net.Sockets
Imports System.Net
Imports System.Xml.Linq
Imports System.Collections.Immutable
Imports Zenletix.SpikemarkCore.PosiStageNet
Imports System.Xml


Namespace Persistence.Common
Public Class PSNDataMapper
    Implements IPSNDataMapper

    ''' <summary>
    ''' Supplies the stagehand list that a loaded controller and its outputs are bound to, so it has
    ''' to be assigned before Load is called.
    ''' </summary>
    Public Property Show As Show Implements IPSNDataMapper.Show

    ' Save
    Public Sub Save(writer As XmlWriter, item As Object) Implements IDataMapper.Save
        Dim controller = DirectCast(item, PSNController)

        writer.WriteStartElement("psnConnection")
        writer.WriteStartElement("address")
        Dim addr As String
        ' An unset remote address is written as an empty string. On load, IPAddress.Parse rejects
        ' that empty text, so the default endpoint is kept.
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
        writer.WriteEndElement()

        writer.WriteStartElement("serverName")
        writer.WriteValue(controller.ServerName)
        writer.WriteEndElement()

        ' Every output is cast to MotorPositionPSNOutput, so a controller holding any other output
        ' type makes Save throw at this point.
        For Each out In controller.Outputs.ToList()
            Dim posOut As MotorPositionPSNOutput = DirectCast(out, MotorPositionPSNOutput)
            writer.WriteStartElement("motor-output")
            writer.WriteStartElement("id")
            ' Outputs are keyed by their stagehand's id, which Create later looks up in
            ' Show.Stagehands to reattach the output.
            writer.WriteValue(posOut.Stagehand.ID.ToString())
            writer.WriteEndElement()

            writer.WriteStartElement("name")
            writer.WriteValue(posOut.OutputName)
            writer.WriteEndElement()
            writer.WriteStartElement("active")
            writer.WriteValue(posOut.IsActive)
            writer.WriteEndElement()
            writer.WriteStartElement("direction")
            writer.WriteValue(posOut.Direction)
            writer.WriteEndElement()
            writer.WriteEndElement()
        Next
    End Sub

    ' Load
    Public Function Load(e As XElement) As PSNController Implements IPSNDataMapper.Load
        Return DirectCast(Create(e), PSNController)
    End Function

    Private Function Create(e As XElement, Optional owner As Object = Nothing) As Object Implements IDataMapper.Create
        ' The controller starts with a fixed default connection, which stays in effect when the
        ' file has no psnConnection block or its address fails to parse.
        Dim controller = New PSNController(Show.Stagehands,
                                           New PSNConnection("236.10.10.10", 56565))

        ' Connection Information
        Dim psnConnectionE As IEnumerable(Of XElement) = e.Descendants(XName.Get("psnConnection", ""))
        ' Only the first psnConnection element found at any depth below e is read.
        If psnConnectionE.Count > 0 Then
            Dim CE As XElement = psnConnectionE.First()

            Dim addr As String = ""
            ParseString(addr, CE.Elements(XName.Get("address", "")).Value)
            ' Address and port share one Try. IPAddress.Parse runs first, so a bad address skips
            ' the port read and both keep their defaults; the failure is logged as a warning
            ' instead of aborting the load.
            Try
                controller.Connection.RemoteAddress = IPAddress.Parse(addr)
                ParseInteger(controller.Connection.Port, CE.Elements(XName.Get("port", "")).Value)
            Catch ex As FormatException
                ZENLETIX.Logging.ActivityLog.LogWarn(
                    Me,
                    "Unable to parse PSN remote address and port while reading file.")
            End Try
            ParseInteger(controller.UpdateDataIntervalMs, CE.Elements(XName.Get("updateIntervalMS", "")).Value)

            Dim isSending As Boolean
            ParseBoolean(isSending, CE.Elements(XName.Get("isSending", "")).Value)
            ' Sending starts only after the address, port and interval are in place, so the first
            ' messages use the loaded settings.
            If isSending Then
                controller.Connection.StartSendingMessages()
            End If
        End If

        ' serverName is taken from the first such element at any depth below e.
        ParseString(controller.ServerName, e.Descendants(XName.Get("serverName", "")).Value)

        ' Outputs
        Dim outputsE As IEnumerable(Of XElement) = e.Descendants(XName.Get("motor-output", ""))


        Dim ID As Guid
        Dim name As String
        For Each oE As XElement In outputsE
            ParseGUID(ID, oE.Elements(XName.Get("id", "")).Value)
            ParseString(name, oE.Elements(XName.Get("name", "")).Value)

            ' An output whose stagehand id is not in the show is skipped, so it is dropped on load
            ' without a warning.
            Dim st As Stagehand = Show.Stagehands.GetById(ID)
            If st IsNot Nothing Then
                ' InsertOrRenameOutput returns the output for this stagehand under the saved name,
                ' and the result is cast so its active flag and direction can be set from the
                ' file.
                Dim mout As MotorPositionPSNOutput = DirectCast(controller.InsertOrRenameOutput(st, name), MotorPositionPSNOutput)
                ParseBoolean(mout.IsActive, oE.Elements(XName.Get("active", "")).Value)
                ParseEnum(mout.Direction, oE.Elements(XName.Get("direction", "")).Value)
            End If

        Next

        Return controller
    End Function
End Class
End Namespace
