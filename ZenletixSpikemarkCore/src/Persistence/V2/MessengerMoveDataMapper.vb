' Writes and reads a messenger move as XML child elements. Save emits the messenger's name and ID,
' then a spike element holding the spike ID and its message. Load records the owning cue from its
' parameters and hands off to Create. Create resolves the messenger through Show by ID, builds the
' move in that cue and attaches a new spike carrying only the saved message. Show must be set
' before any load.
Imports System.Xml
Imports System.Xml.Linq
Imports Zenletix.SpikemarkCore.Persistence.V2.Models

Namespace Persistence.V2
    Public Class MessengerMoveDataMapper
        Implements IMessengerMoveDataMapper

        Private _oldCue As OldCue

        Public Sub Save(writer As XmlWriter, item As Object) Implements IDataMapper.Save
            ' Callers must already have the move's own element open, since everything below is
            ' written as its children; an item of any other type makes DirectCast throw
            ' InvalidCastException.
            Dim move As OldMessengerMovement = DirectCast(item, OldMessengerMovement)
            writer.WriteStartElement("messengerName")
            writer.WriteValue(move.Stagehand.Name)
            writer.WriteEndElement()

            writer.WriteStartElement("messengerID")
            writer.WriteValue(move.Stagehand.ID.ToString)
            writer.WriteEndElement()


            Dim spike As MessengerSpike = DirectCast(move.Position, MessengerSpike)
            writer.WriteStartElement("spike")
            writer.WriteStartElement("id")
            writer.WriteValue(spike.ID.ToString)
            writer.WriteEndElement()

            writer.WriteStartElement("message")
            writer.WriteValue(spike.Message)
            writer.WriteEndElement()

            writer.WriteEndElement()
        End Sub

        Public Property Show As Show Implements IMessengerMoveDataMapper.Show

        Public Function Load(Of T)(e As XElement, params As IStagehandMoveLoadParameters) As T Implements IMessengerMoveDataMapper.Load
            ' _oldCue is the only way the cue reaches Create, so a direct Create call uses
            ' whichever cue the last Load stored, which is Nothing before any Load.
            _oldCue = DirectCast(params.Owner, OldCue)
            Return CType(Create(e), T)
        End Function

        Public Function Create(e As XElement, Optional owner As Object = Nothing) As Object Implements IDataMapper.Create
            Dim messengerID As New Guid
            XMLHelper.ParseGUID(messengerID, e.Elements("messengerID").Value)
            Dim messenger As Stagehand = Show.Stagehands.GetById(messengerID)

            Dim move As New OldMessengerMovement(DirectCast(messenger, Messenger), _oldCue)

            Dim spikeEElements = e.Descendants("spike")
            Dim s As New MessengerSpike
            XMLHelper.ParseString(s.Message, spikeEElements.First.Elements("message").Value)
            move.Position = s
            move.MessengerStateChanged()
            ' Dirty flags are cleared last, after the position assignment and the state-change
            ' call, so the freshly loaded spike and move start unmodified.
            s.IsDirty = False
            move.IsDirty = False
            Return move
        End Function
    End Class
End Namespace
