' Persists a UDPShowControlController: Save writes one connection element holding address, port,
' update interval, sending state and output pattern, then one motor-output element per output with
' the stagehand Guid, name and active flag. Create starts from a controller with a default
' connection, applies the first connection element, and only then starts sending if it was sending
' when saved. Outputs are reattached by looking their stagehand up in the Show property, which
' must be assigned before Load.
Imports Zenletix.SpikemarkCore.Spikes
Imports Zenletix.SpikemarkCore.ShowControlOutput
Imports Zenletix.SpikemarkCore.UDPShowControl
Imports System.Net

Namespace Persistence.V2

    Public Class UDPShowControlDataMapper
        Implements IUDPShowControlDataMapper

#Region " IDataMapper implementation "

#Region " Save "
        Public Sub Save(ByVal writer As System.Xml.XmlWriter, ByVal item As Object) Implements IDataMapper.Save

            Dim s As UDPShowControlController = DirectCast(item, UDPShowControlController)

            writer.WriteStartElement("connection")

            writer.WriteStartElement("address")
            ' A missing remote address is saved as an empty string, which IPAddress.Parse rejects
            ' on load, so it falls into the warning path.
            Dim addr As String = If(s.Connection.RemoteAddress Is Nothing, "", s.Connection.RemoteAddress.ToString)
            writer.WriteValue(addr)
            writer.WriteEndElement()

            writer.WriteStartElement("port")
            writer.WriteValue(s.Connection.Port)
            writer.WriteEndElement()

            writer.WriteStartElement("updateIntervalMS")
            writer.WriteValue(s.UpdateDataIntervalMs)
            writer.WriteEndElement()

            writer.WriteStartElement("isSending")
            writer.WriteValue(s.Connection.IsSending)
            writer.WriteEndElement()

            writer.WriteStartElement("pattern")
            writer.WriteValue(s.OutputPattern)
            writer.WriteEndElement()

            writer.WriteEndElement()

            ' ToList enumerates a new list, so the loop does not iterate the live Outputs
            ' collection.
            For Each o As BaseStagehandCommunicationOutput In s.Outputs.ToList

                writer.WriteStartElement("motor-output")

                writer.WriteStartElement("id")
                writer.WriteValue(o.Stagehand.ID.ToString)
                writer.WriteEndElement()

                writer.WriteStartElement("name")
                writer.WriteValue(o.OutputName)
                writer.WriteEndElement()

                writer.WriteStartElement("active")
                writer.WriteValue(o.IsActive)
                writer.WriteEndElement()

                writer.WriteEndElement()

            Next

        End Sub
#End Region

#Region " Load "
        Public Function Load(ByVal e As System.Xml.Linq.XElement) As UDPShowControlController Implements IUDPShowControlDataMapper.Load

            Return CType(Create(e, Nothing), UDPShowControlController)

        End Function
#End Region

#Region " Create "
        Private Function Create(e As System.Xml.Linq.XElement, Optional owner As Object = Nothing) As Object Implements IDataMapper.Create

            ' The default connection values stay in effect for anything the connection element
            ' does not override.
            Dim tmp As New UDPShowControlController(Show.Stagehands, New UDPShowControlConnection("127.0.0.1", 7878))

            Dim connElements As IEnumerable(Of XElement) = e.Descendants(XName.Get("connection"))

            ' Only the first connection element found at any depth is applied; without one the
            ' defaults remain and sending is not started.
            If connElements.Count > 0 Then

                Dim connElement As XElement = connElements.First()

                Dim addr As String = ""
                ParseString(addr, connElement.Elements(XName.Get("address")).Value)
                ' If IPAddress.Parse throws FormatException, the port line is skipped and the port
                ' keeps its default; for example, an empty saved address logs one warning and
                ' leaves both address and port at their defaults.
                Try
                    tmp.Connection.RemoteAddress = IPAddress.Parse(addr)
                    ParseInteger(tmp.Connection.Port, connElement.Elements(XName.Get("port")).Value)

                Catch ex As FormatException
                    ActivityLog.Instance.AddLogItem(New LogItem(Me, "Unable to parse UDP Show Control remote address and port while reading file.", TraceEventType.Warning))
                End Try

                ParseInteger(tmp.UpdateDataIntervalMs, connElement.Elements(XName.Get("updateIntervalMS")).Value)

                ParseString(tmp.OutputPattern, connElement.Elements(XName.Get("pattern")).Value)

                Dim isSending As Boolean
                ParseBoolean(isSending, connElement.Elements(XName.Get("isSending")).Value)
                ' Sending starts only after address, port, interval and pattern are set, so the
                ' first messages use the loaded settings.
                If isSending Then
                    tmp.Connection.StartSendingMessages()
                End If

            End If

            connElements = e.Descendants(XName.Get("motor-output"))

            For Each output As XElement In connElements


                Dim id As Guid
                ParseGUID(id, output.Elements(XName.Get("id")).Value)

                Dim outputName As String
                ParseString(outputName, output.Elements(XName.Get("name")).Value)

                ' An output whose Guid matches no stagehand in the show is dropped without a log
                ' entry.
                Dim stagehand As Stagehand = Show.Stagehands.GetById(id)
                If Not stagehand Is Nothing Then
                    ' InsertOrRenameOutput returns the output for that stagehand, and its active
                    ' flag is then set from the saved value.
                    Dim o As BaseStagehandCommunicationOutput = tmp.InsertOrRenameOutput(stagehand, outputName)
                    ParseBoolean(o.IsActive, output.Elements(XName.Get("active")).Value)
                End If

            Next

            Return tmp

        End Function
#End Region

#End Region

        Public Property Show As Show Implements IUDPShowControlDataMapper.Show
    End Class

End Namespace
