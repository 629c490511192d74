' Persists a Modbus write-coil move as XML. Save writes the effect's name and ID, then a spike
' element with the spike ID, coil number and output value. Load stores the owning cue from its
' parameters and calls Create. Create looks the effect up in Show by ID, creates the move in that
' cue and fills a new spike from the coil and output elements. The move is told of its effect
' state, and both dirty flags are cleared before it is returned.
Imports System.Xml
Imports System.Xml.Linq
Imports Zenletix.SpikemarkCore.Persistence.V2.Models

Namespace Persistence.V2
    Public Class ModbusMovementDataMapper
        Implements IModbusMovementDataMapper

        Private _oldCue As Models.OldCue

        Public Sub Save(writer As XmlWriter, item As Object) Implements IDataMapper.Save
            Dim move As OldModbusWriteCoilMovement = DirectCast(item, OldModbusWriteCoilMovement)
            writer.WriteStartElement("modbusEffectName")
            writer.WriteValue(move.Stagehand.Name)
            writer.WriteEndElement()

            writer.WriteStartElement("modbusEffectID")
            writer.WriteValue(move.Stagehand.ID.ToString)
            writer.WriteEndElement()


            Dim spike As ModbusWriteCoilSpike = DirectCast(move.Position, ModbusWriteCoilSpike)
            writer.WriteStartElement("spike")
            writer.WriteStartElement("id")
            writer.WriteValue(spike.ID.ToString)
            writer.WriteEndElement()

            writer.WriteStartElement("coil")
            writer.WriteValue(spike.Coil)
            writer.WriteEndElement()

            writer.WriteStartElement("output")
            writer.WriteValue(spike.Output)
            writer.WriteEndElement()

            writer.WriteEndElement()
        End Sub

        Public Property Show As Show Implements IModbusMovementDataMapper.Show

        Public Function Load(Of T)(e As XElement, params As IStagehandMoveLoadParameters) As T Implements IModbusMovementDataMapper.Load
            ' Create reads the cue from this field, so a direct Create call reuses the cue of the
            ' previous Load.
            _oldCue = DirectCast(params.Owner, Models.OldCue)
            Return CType(Create(e), T)
        End Function

        Public Function Create(e As XElement, Optional owner As Object = Nothing) As Object Implements IDataMapper.Create
            Dim stagehandID As New Guid
            XMLHelper.ParseGUID(stagehandID, e.Elements("modbusEffectID").Value)
            Dim stagehand As Stagehand = Show.Stagehands.GetById(stagehandID)

            ' DirectCast throws InvalidCastException when the ID names a stagehand that is not a
            ' ModbusEffect; a Nothing lookup result passes through as Nothing.
            Dim move As New OldModbusWriteCoilMovement(DirectCast(stagehand, ModbusEffect), _oldCue)

            Dim spikeEElements = e.Descendants("spike")
            Dim s As New ModbusWriteCoilSpike
            ' Output is parsed as an enum and Coil as an integer, each from the first spike
            ' element found at any depth below e.
            XMLHelper.ParseEnum(s.Output, spikeEElements.First.Elements("output").Value)
            XMLHelper.ParseInteger(s.Coil, spikeEElements.First.Elements("coil").Value)
            move.Position = s
            move.ModbusEffectStateChanged()
            s.IsDirty = False
            move.IsDirty = False
            Return move
        End Function
    End Class
End Namespace
