' Writes an OSC messenger movement to XML and rebuilds it, attaching the rebuilt move to a
' sequence step. Save emits the messenger's name and ID, the move's Guid, and a spike element
' holding the OSC message spike's id and message text. Load records the owning step from the load
' parameters and then calls Create. Create finds the messenger in the show by ID, builds the
' movement and its spike, and adds the move to that step's children. Create depends on an earlier
' Load call to supply that step.
Imports Zenletix.SpikemarkCore.Movements
Imports System.Xml.Linq
Imports Zenletix.SpikemarkCore.Spikes

Namespace Persistence.V3
    Public Class OSCMessengerMoveDataMapper3
        Implements IOSCMovementDataMapper

        ''' <summary>
        ''' Owning step captured by Load; Create sets it as the move's executor and appends the move
        ''' to its Children.
        ''' </summary>
        Private _sqStep As SequenceStep

        Property Show As Show Implements IOSCMovementDataMapper.Show

        Sub Save(writer As Xml.XmlWriter, item As Object) Implements IDataMapper.Save
            Dim move = DirectCast(item, OSCMessengerMovement)

            'save position data
            writer.WriteStartElement("messengerName")
            writer.WriteValue(move.Stagehand.Name)
            writer.WriteEndElement()

            writer.WriteStartElement("messengerID")
            writer.WriteValue(move.Stagehand.ID.ToString)
            writer.WriteEndElement()

            writer.WriteStartElement("moveID")
            writer.WriteValue(move.Guid.ToString)
            writer.WriteEndElement()

            ' The position must be an OSCMessageSpike; any other spike type fails this cast.
            Dim stPos = DirectCast(move.Position, OSCMessageSpike)
            writer.WriteStartElement("spike")
            writer.WriteStartElement("id")
            writer.WriteValue(stPos.ID.ToString)
            writer.WriteEndElement()
            writer.WriteStartElement("message")
            writer.WriteValue(stPos.MessageString)
            writer.WriteEndElement()
            writer.WriteEndElement()
        End Sub

        Function Load(Of T)(e As XElement, params As IStagehandMoveLoadParameters) As T Implements IOSCMovementDataMapper.Load
            _sqStep = params.Owner
            Return Create(e)
        End Function

        Function Create(e As XElement, Optional owner As Object = Nothing) As Object Implements IDataMapper.Create
            Dim messengerID As Guid
            ParseGUID(messengerID, e.Elements("messengerID").Value)

            Dim moveId As Guid
            ParseGUID(moveId, e.Elements("moveID").Value)

            Dim messenger = Show.Stagehands.GetById(messengerID)

            Dim move = New OSCMessengerMovement(messenger, moveId)

            Dim posXElement As IEnumerable(Of XElement) = e.Descendants("spike")

            Dim spike As New OSCMessageSpike

            With spike
                ParseString(.MessageString, posXElement.First.Elements("message").Value)
            End With

            move.Position = spike
            move.Executor = _sqStep
            _sqStep.Children.Add(move)

            spike.IsDirty = False
            move.IsDirty = False

            Return move
        End Function

    End Class
End Namespace
