' Persists a Watchout controller's settings as XML and rebuilds a controller from that XML. Save
' writes one connection element holding the address, port, update interval, transition-rate flag
' and sending flag. After it comes one motor-output element per output, carrying the stagehand ID,
' output name and active flag. Load hands off to Create, which reads the same element names back,
' so a name changed on one side must change on the other. Show must be set before Load, because
' Create takes the stagehand list from it both to build the controller and to resolve each
' output's stagehand.
Imports Zenletix.SpikemarkCore.UDPShowControl
Imports System.Xml
Imports Zenletix.SpikemarkCore.ShowControlOutput
Imports ZENLETIX.Logging

Namespace Persistence.Common
Public Class WatchoutDataMapper : Implements IWatchoutDataMapper

    Public Property Show As Show Implements IWatchoutDataMapper.Show

    ''' <summary>
    ''' Save the Watchout Controller settings to the XMLWriter
    ''' </summary>
    Public Sub Save(writer As System.Xml.XmlWriter, item As Object) Implements IDataMapper.Save

        Dim ctrl As WatchoutController = CType(item, WatchoutController)

        writer.WriteStartElement("connection")

        writer.WriteStartElement("address")
        ' With no remote address set, an empty string is written so the address element is still
        ' present.
        Dim addr As String = If(ctrl.Connection.RemoteAddress IsNot Nothing, ctrl.Connection.RemoteAddress.ToString(), "")
        writer.WriteValue(addr)
        writer.WriteEndElement()

        writer.WriteStartElement("port")
        writer.WriteValue(ctrl.Connection.Port)
        writer.WriteEndElement()

        writer.WriteStartElement("updateIntervalMS")
        writer.WriteValue(ctrl.UpdateDataIntervalMs)
        writer.WriteEndElement()

        writer.WriteStartElement("includeTransitionRate")
        writer.WriteValue(ctrl.IncludeTransitionRate)
        writer.WriteEndElement()

        writer.WriteStartElement("isSending")
        writer.WriteValue(ctrl.Connection.IsSending)
        writer.WriteEndElement()

        writer.WriteEndElement()

        ' ToList makes a new list, so the loop walks a snapshot of Outputs rather than the live
        ' collection.
        For Each output As BaseStagehandCommunicationOutput In ctrl.Outputs.ToList()

            writer.WriteStartElement("motor-output")

            writer.WriteStartElement("id")
            writer.WriteValue(output.Stagehand.ID.ToString())
            writer.WriteEndElement()

            writer.WriteStartElement("name")
            writer.WriteValue(output.OutputName)
            writer.WriteEndElement()

            writer.WriteStartElement("active")
            writer.WriteValue(output.IsActive)
            writer.WriteEndElement()

            writer.WriteEndElement()

        Next

    End Sub

    ''' <summary>
    ''' Load Watchout Controller data from XElement
    ''' </summary>
    Public Function Load(e As XElement) As WatchoutController Implements IWatchoutDataMapper.Load

        Return CType(Create(e), WatchoutController)

    End Function

    ''' <summary>
    ''' Read Watchout Controller data from XElement
    ''' </summary>
    Private Function Create(e As XElement, Optional owner As Object = Nothing) As Object Implements IDataMapper.Create

        Dim controller As New WatchoutController(Show.Stagehands, New WatchoutConnection(3040))
        Dim conns As IEnumerable(Of XElement) = e.Descendants(XName.Get("connection", ""))
        Dim stGUID As Guid
        Dim stOutputName As String
        ' Descendants searches at any depth, and only the first connection element found is used.
        ' Without one, the controller keeps the settings its constructor gave it.
        If conns.Count > 0 Then
            Dim conn As XElement = conns.First()
            Dim addr As String = ""
            XMLHelper.ParseString(addr, conn.Elements(XName.Get("address", "")).Value)
            ' The port is parsed inside the same Try as the address, so an address that
            ' IPAddress.Parse rejects with FormatException also skips the port. The interval and
            ' flags below are still read.
            Try
                controller.Connection.RemoteAddress = System.Net.IPAddress.Parse(addr)
                With controller.Connection
                    ' The Port property is the helper's target; a property passed ByRef is copied
                    ' in and written back after the call.
                    XMLHelper.ParseInteger(.Port, conn.Elements(XName.Get("port", "")).Value)
                End With
            Catch ex As FormatException
                ActivityLog.LogWarn(Me, "Unable to parse Watchout remote address and port while reading file.")
            End Try
            With controller
                XMLHelper.ParseInteger(.UpdateDataIntervalMs, conn.Elements(XName.Get("updateIntervalMS", "")).Value)
                XMLHelper.ParseBoolean(.IncludeTransitionRate, conn.Elements(XName.Get("includeTransitionRate", "")).Value)
            End With

            Dim isSending As Boolean
            XMLHelper.ParseBoolean(isSending, conn.Elements(XName.Get("isSending", "")).Value)
            ' Sending starts only after the address and port have been loaded, so messages go to
            ' the restored endpoint.
            If isSending Then
                controller.Connection.StartSendingMessages()
            End If
        End If


        conns = e.Descendants(XName.Get("motor-output", ""))
        For Each el As XElement In conns
            XMLHelper.ParseGUID(stGUID, el.Elements(XName.Get("id", "")).Value)
            XMLHelper.ParseString(stOutputName, el.Elements(XName.Get("name", "")).Value)
            ' An ID with no matching stagehand in the show is skipped, so that output and its
            ' active flag are dropped.
            Dim st As Stagehand = Show.Stagehands.GetById(stGUID)
            If st IsNot Nothing Then
                ' InsertOrRenameOutput hands back the output for this stagehand, and its IsActive
                ' is then set from the saved flag.
                Dim output As BaseStagehandCommunicationOutput = controller.InsertOrRenameOutput(st, stOutputName)
                XMLHelper.ParseBoolean(output.IsActive, el.Elements(XName.Get("active", "")).Value)
            End If
        Next

        Return controller
    End Function

End Class
End Namespace
