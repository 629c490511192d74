' Saves and restores the settings of Show's existing OSC input trigger instead of creating a new
' trigger. Save records whether the trigger connection is connected at that moment. Create updates
' Show.OSCTrigger in place, applies both ports first, and connects only when that saved state was
' true.
Imports System.Text.Json
Imports System.Xml.Serialization
Imports Zenletix.SpikemarkCore.InputTriggers
Imports Zenletix.SpikemarkCore.OpenSoundControl
Imports Zenletix.SpikemarkCore.Stagehands

Namespace Persistence.Common
    Public Class OSCInputDataMapper
        Implements IOSCInputDataMapper

#Region "Fields"

#End Region

        Public Sub New()

        End Sub

#Region "Properties"

        ''' <summary>
        ''' Must be set before Load, because Create changes Show.OSCTrigger and returns that same
        ''' object.
        ''' </summary>
        Public Property Show() As Show Implements IOSCInputDataMapper.Show
#End Region

#Region "Events and Handlers"

#End Region

#Region "Methods"

        Public Sub Save(ByVal writer As System.Xml.XmlWriter, ByVal item As Object) Implements IDataMapper.Save
            Dim osc As InputTriggers.OSCInputTrigger = CType(item, InputTriggers.OSCInputTrigger)

            writer.WriteStartElement("shouldRespond")
            writer.WriteValue(osc.ShouldRespond)
            writer.WriteEndElement()

            writer.WriteStartElement("wasEnabled")
            ' Stored as wasEnabled, this is the live connection state when saving, not a separate
            ' setting.
            writer.WriteValue(osc.TriggerConnection.IsConnected)
            writer.WriteEndElement()


            writer.WriteStartElement("triggerPort")
            writer.WriteValue(osc.TriggerConnection.Port)
            writer.WriteEndElement()


            writer.WriteStartElement("responsePort")
            ' ResponseConnection must be an OSCStagehandConnection, or this cast throws.
            writer.WriteValue(CType(osc.ResponseConnection, OSCStagehandConnection).Port)
            writer.WriteEndElement()

        End Sub

        Function Load(ByVal e As System.Xml.Linq.XElement) As InputTriggers.OSCInputTrigger Implements IOSCInputDataMapper.Load
            Return CType(Create(e), InputTriggers.OSCInputTrigger)
        End Function

        Private Function Create(ByVal e As System.Xml.Linq.XElement, Optional owner As Object = Nothing) As Object Implements IDataMapper.Create


            Dim osc As OSCInputTrigger = Show.OSCTrigger

            XMLHelper.ParseBoolean(osc.ShouldRespond, e.Elements("shouldRespond").Value)

            XMLHelper.ParseInteger(osc.TriggerConnection.Port, e.Elements("triggerPort").Value)

            ' The port is copied to a local, parsed, then assigned back through a second cast of
            ' ResponseConnection.
            Dim port = CType(osc.ResponseConnection, OSCStagehandConnection).Port
            XMLHelper.ParseInteger(port, e.Elements("responsePort").Value)
            CType(osc.ResponseConnection, OSCStagehandConnection).Port = port

            Dim wasEnabled As Boolean = False
            XMLHelper.ParseBoolean(wasEnabled, e.Elements("wasEnabled").Value)
            ' Both ports are applied before Connect, so the connection opens on the loaded trigger
            ' port.
            If wasEnabled Then
                osc.TriggerConnection.Connect()
            End If
            Return osc

        End Function

#End Region

    End Class
End Namespace
