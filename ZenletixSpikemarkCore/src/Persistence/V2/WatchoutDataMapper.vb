' Saves and restores a WatchoutController. Save writes a connection element with address, port,
' update interval, the include-transition-rate flag and sending state, followed by one
' motor-output element per output naming its stagehand Guid, output name and active flag. Create
' builds a controller around a default WatchoutConnection, applies the first connection element,
' restarts sending if it was on, and reattaches outputs through stagehands found in the Show
' property, which must be set before Load.
Imports Zenletix.SpikemarkCore.Spikes
Imports Zenletix.SpikemarkCore.ShowControlOutput
Imports Zenletix.SpikemarkCore.UDPShowControl
Imports System.Net

Namespace Persistence.V2

    Public Class WatchoutDataMapper
        Implements IWatchoutDataMapper

#Region " IDataMapper implementation "

#Region " Save "
        Public Sub Save(ByVal writer As System.Xml.XmlWriter, ByVal item As Object) Implements IDataMapper.Save

            Dim s As WatchoutController = DirectCast(item, WatchoutController)

            writer.WriteStartElement("connection")

            writer.WriteStartElement("address")
            ' With no remote address set, an empty string is stored; on load that string makes
            ' IPAddress.Parse throw and a warning is logged.
            Dim addr As String = If(s.Connection.RemoteAddress Is Nothing, "", s.Connection.RemoteAddress.ToString)
            writer.WriteValue(addr)
            writer.WriteEndElement()

            writer.WriteStartElement("port")
            writer.WriteValue(s.Connection.Port)
            writer.WriteEndElement()

            writer.WriteStartElement("updateIntervalMS")
            writer.WriteValue(s.UpdateDataIntervalMs)
            writer.WriteEndElement()

            writer.WriteStartElement("includeTransitionRate")
            writer.WriteValue(s.IncludeTransitionRate)
            writer.WriteEndElement()

            writer.WriteStartElement("isSending")
            writer.WriteValue(s.Connection.IsSending)
            writer.WriteEndElement()

            writer.WriteEndElement()

            ' Iterating a ToList copy keeps the loop off the live Outputs collection.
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
        Public Function Load(ByVal e As System.Xml.Linq.XElement) As WatchoutController Implements IWatchoutDataMapper.Load

            Return CType(Create(e, Nothing), WatchoutController)

        End Function
#End Region

#Region " Create "
        Private Function Create(e As System.Xml.Linq.XElement, Optional owner As Object = Nothing) As Object Implements IDataMapper.Create

            ' The file's address and port replace these defaults only when they parse; the
            ' interval and transition-rate flag are read independently of that.
            Dim tmp As New WatchoutController(Show.Stagehands, New WatchoutConnection(3040))

            Dim connElements As IEnumerable(Of XElement) = e.Descendants(XName.Get("connection"))

            ' Only the first matching connection element counts; a file without one keeps the
            ' defaults and does not start sending.
            If connElements.Count > 0 Then

                Dim connElement As XElement = connElements.First()

                Dim addr As String = ""
                ParseString(addr, connElement.Elements(XName.Get("address")).Value)
                ' Address and port share one Try: a malformed address throws before the port is
                ' read, so the default port survives along with the existing address.
                Try
                    tmp.Connection.RemoteAddress = IPAddress.Parse(addr)
                    ParseInteger(tmp.Connection.Port, connElement.Elements(XName.Get("port")).Value)

                Catch ex As FormatException
                    ActivityLog.Instance.AddLogItem(New LogItem(Me, "Unable to parse Watchout remote address and port while reading file.", TraceEventType.Warning))
                End Try

                ParseInteger(tmp.UpdateDataIntervalMs, connElement.Elements(XName.Get("updateIntervalMS")).Value)
                ParseBoolean(tmp.IncludeTransitionRate, connElement.Elements(XName.Get("includeTransitionRate")).Value)

                Dim isSending As Boolean
                ParseBoolean(isSending, connElement.Elements(XName.Get("isSending")).Value)
                ' StartSendingMessages comes last so sending begins with the loaded address, port
                ' and interval in place.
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

                ' Outputs whose stagehand is not found in the show are skipped silently.
                Dim stagehand As Stagehand = Show.Stagehands.GetById(id)
                If Not stagehand Is Nothing Then
                    ' The active flag is applied to whichever output InsertOrRenameOutput returns
                    ' for that stagehand.
                    Dim o As BaseStagehandCommunicationOutput = tmp.InsertOrRenameOutput(stagehand, outputName)
                    ParseBoolean(o.IsActive, output.Elements(XName.Get("active")).Value)
                End If

            Next

            Return tmp

        End Function
#End Region

#End Region

        Public Property Show As Show Implements IWatchoutDataMapper.Show
    End Class

End Namespace
