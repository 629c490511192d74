' Persists an OSC message move using the same element names as the messenger mapper:
' messengerName, messengerID, and a spike with id and message. The text comes from the spike's
' MessageString. Create resolves the stagehand through Show by messengerID, builds the move in the
' cue that Load stored from its parameters, and gives it a new spike with the saved message.
Imports System.Xml
Imports System.Xml.Linq
Imports Zenletix.SpikemarkCore.FxActions
Namespace Persistence.V2
    Public Class OSCMessageMovementDataMapper
        Implements IOSCMovementDataMapper

        Private _oldCue As Models.OldCue

        Public Property Show As Show Implements IOSCMovementDataMapper.Show

        Public Sub Save(writer As XmlWriter, item As Object) Implements IDataMapper.Save
            Dim move As Models.OldOSCMessageMovement = DirectCast(item, Models.OldOSCMessageMovement)
            writer.WriteStartElement("messengerName")
            writer.WriteValue(move.Stagehand.Name)
            writer.WriteEndElement()

            writer.WriteStartElement("messengerID")
            writer.WriteValue(move.Stagehand.ID.ToString)
            writer.WriteEndElement()


            Dim spike As OSCMessageSpike = DirectCast(move.Position, OSCMessageSpike)
            writer.WriteStartElement("spike")
            writer.WriteStartElement("id")
            writer.WriteValue(spike.ID.ToString)
            writer.WriteEndElement()

            writer.WriteStartElement("message")
            writer.WriteValue(spike.MessageString)
            writer.WriteEndElement()

            writer.WriteEndElement()
        End Sub

        Public Function Load(Of T)(e As XElement, params As IStagehandMoveLoadParameters) As T Implements IOSCMovementDataMapper.Load
            _oldCue = DirectCast(params.Owner, Models.OldCue)
            Return CType(Create(e), T)
        End Function

        Public Function Create(e As XElement, Optional owner As Object = Nothing) As Object Implements IDataMapper.Create
            Dim messengerID As New Guid
            XMLHelper.ParseGUID(messengerID, e.Elements("messengerID").Value)
            Dim messenger As Stagehand = Show.Stagehands.GetById(messengerID)

            ' DirectCast throws InvalidCastException if the resolved stagehand is not an
            ' OSCStagehand; a Nothing lookup result passes through as Nothing.
            Dim move As New Models.OldOSCMessageMovement(DirectCast(messenger, OSCStagehand), _oldCue)

            Dim spikeEElements = e.Descendants("spike")
            Dim s As New OSCMessageSpike
            XMLHelper.ParseString(s.MessageString, spikeEElements.First.Elements("message").Value)
            move.Position = s
            move.MessengerStateChanged()
            ' Both dirty flags are cleared only after the state-change call, so the move comes
            ' back unmodified.
            s.IsDirty = False
            move.IsDirty = False
            Return move
        End Function
    End Class
End Namespace
