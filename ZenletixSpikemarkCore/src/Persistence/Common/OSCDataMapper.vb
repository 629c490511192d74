' Saves an OSCController as one oscConnection element followed by one motor-output element per
' output, and builds a new controller from that XML. Create needs Show to be set: the controller
' is built from Show.Stagehands, and each output is matched back to a stagehand by its saved ID.
' Saved connection settings replace a fixed default address and port. The controller starts
' sending only when the saved isSending value is true.
Imports System.Text.Json
Imports System.Xml.Serialization
Imports ZENLETIX.Logging
Imports Zenletix.SpikemarkCore.OpenSoundControl
Imports Zenletix.SpikemarkCore.Stagehands

Namespace Persistence.Common
    Public Class OSCDataMapper
        Implements IOSCDataMapper

#Region "Fields"

#End Region

        Public Sub New()

        End Sub

        ''' <summary>
        ''' Must be assigned before Load, because Create reads Stagehands from it.
        ''' </summary>
        Public Property Show As Show Implements IOSCDataMapper.Show

#Region "Methods"

        Public Sub Save(writer As System.Xml.XmlWriter, item As Object) Implements IDataMapper.Save

            Dim osc As OSCController = CType(item, OSCController)

            writer.WriteStartElement("oscConnection")

            'We could use the SerializationMode but that uses the properties not fields
            writer.WriteStartElement("address")
            ' A missing remote address is saved as an empty string. Create cannot parse that as an
            ' IP address, so the default address and port stay in place.
            Dim addr As String = If(osc.Connection.RemoteAddress IsNot Nothing,
                                        osc.Connection.RemoteAddress.ToString, "")
            writer.WriteValue(addr)
            writer.WriteEndElement()

            writer.WriteStartElement("port")
            writer.WriteValue(osc.Connection.Port)
            writer.WriteEndElement()

            writer.WriteStartElement("updateIntervalMS")
            writer.WriteValue(osc.UpdateDataIntervalMs)
            writer.WriteEndElement()

            writer.WriteStartElement("isSending")
            writer.WriteValue(osc.Connection.IsSending)
            writer.WriteEndElement()

            ' Closes oscConnection; the output mappings are written as its siblings, not inside
            ' it.
            writer.WriteEndElement()

            'Add in all the output mappings
            For Each outputCopy As OpenSoundControl.MotorPositionOSCOutput In osc.Outputs.ToList
                ' The loop runs over a ToList copy of Outputs, and its typed variable converts
                ' each output to MotorPositionOSCOutput, so an output of any other type throws.
                writer.WriteStartElement("motor-output")

                writer.WriteStartElement("id")
                ' The stagehand's ID is stored so that Create can look the stagehand up again.
                writer.WriteValue(outputCopy.Stagehand.ID.ToString)
                writer.WriteEndElement()

                writer.WriteStartElement("name")
                writer.WriteValue(outputCopy.OutputName)
                writer.WriteEndElement()

                writer.WriteStartElement("active")
                writer.WriteValue(outputCopy.IsActive)
                writer.WriteEndElement()

                writer.WriteStartElement("address")
                writer.WriteValue(outputCopy.Address)
                writer.WriteEndElement()

                writer.WriteStartElement("scale")
                writer.WriteValue(outputCopy.Scaling)
                writer.WriteEndElement()

                writer.WriteEndElement()
            Next
        End Sub

        Shadows Function Load(e As XElement) As OSCController Implements IOSCDataMapper.Load
            Return CType(Create(e), OSCController)
        End Function

        Private Function Create(ByVal e As System.Xml.Linq.XElement, Optional owner As Object = Nothing) As Object Implements IDataMapper.Create

            ' The literal address and port are defaults that the values from oscConnection replace
            ' when they parse.
            Dim osc = New OSCController(Show.Stagehands, New OpenSoundControl.OSCConnection("192.168.10.200", 53000))

            'Read in the OSC Connection
            Dim connectionQuery = From el As Xml.Linq.XElement In e.Descendants(("oscConnection"))

            Dim oscId As Guid
            Dim oscName As String
            ' Only the first oscConnection is used; if there is none, the defaults stay and
            ' sending is not started.
            If connectionQuery.Count > 0 Then
                Dim connectionElement As XElement = connectionQuery.First

                Dim addr As String = ""
                XMLHelper.ParseString(addr, connectionElement.Elements("address").Value)
                Try
                    ' Example: an address saved as "" makes Parse throw FormatException. The port
                    ' line after it is then skipped too, the controller keeps port 53000, and only
                    ' a warning is logged.
                    osc.Connection.RemoteAddress = Net.IPAddress.Parse(addr)

                    ' We don't use the set connection because the osc controller address triggers are connected to the connection
                    XMLHelper.ParseInteger(osc.Connection.Port, connectionElement.Elements("port").Value)

                Catch ex As FormatException
                    ZENLETIX.Logging.ActivityLog.LogWarn(Me, "Unable to parse OSC remote address and port while reading file.")
                End Try

                ' The update interval is read outside the Try, so it still loads when the address
                ' fails.
                XMLHelper.ParseInteger(osc.UpdateDataIntervalMs, connectionElement.Elements("updateIntervalMS").Value)

                Dim shouldSend As Boolean = Nothing
                XMLHelper.ParseBoolean(shouldSend, connectionElement.Elements("isSending").Value)
                ' This code only starts sending and never stops it; a false value leaves the
                ' controller's initial sending state.
                If shouldSend Then
                    osc.Connection.StartSendingMessages()
                End If

            End If

            Dim motorOutputs = From n As XElement In e.Descendants(("motor-output"))

            For Each node As XElement In motorOutputs
                XMLHelper.ParseGUID(oscId, node.Elements("id").Value)
                XMLHelper.ParseString(oscName, node.Elements("name").Value)


                ' The stagehand found and the saved name go to InsertOrRenameOutput. Its result is
                ' cast to MotorPositionOSCOutput before its active flag, address and scaling are
                ' set.
                Dim st As Stagehand = Show.Stagehands.GetById(oscId)

                'skip the rest of this node if no stagehand is found because
                'that control is not available yet.
                If st IsNot Nothing Then
                    Dim oscOutput = CType(osc.InsertOrRenameOutput(st, oscName), OpenSoundControl.MotorPositionOSCOutput)

                    XMLHelper.ParseBoolean(oscOutput.IsActive, node.Elements("active").Value)
                    XMLHelper.ParseString(oscOutput.Address, node.Elements("address").Value)
                    XMLHelper.ParseSingle(oscOutput.Scaling, node.Elements("scale").Value)
                End If
            Next


            Return osc

        End Function


#End Region

    End Class
End Namespace
