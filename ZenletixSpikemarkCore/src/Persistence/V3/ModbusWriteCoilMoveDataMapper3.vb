' Stores a movement that writes a Modbus coil, keeping the coil number and output state in a spike
' element and rebuilding them on load. Load records the owning sequence step. Create finds the
' stagehand from modbusEffectID, builds a new ModbusWriteCoilSpike from the saved coil and output,
' and appends the movement to that step. Save writes into an element the caller has opened.
Imports System
Imports System.Linq
Imports System.Xml
Imports System.Xml.Linq
Imports Zenletix.SpikemarkCore.Movements
Imports Zenletix.SpikemarkCore.Spikes

Namespace Persistence.V3
    Public Class ModbusWriteCoilMoveDataMapper3
        Implements IModbusMovementDataMapper

        Dim _sqStep As SequenceStep

        Private _Show As Show
        Public Property Show() As Show Implements IModbusMovementDataMapper.Show
            Get
                Return _Show
            End Get
            Set(ByVal value As Show)
                _Show = value
            End Set
        End Property

        ''' <summary>
        ''' Position is taken as a ModbusWriteCoilSpike; a reload restores the coil and output it
        ''' carries, while the spike id is written but not read back.
        ''' </summary>
        Sub Save(ByVal writer As System.Xml.XmlWriter, ByVal item As Object) Implements IModbusMovementDataMapper.Save
            Dim movement As ModbusWriteCoilMovement = item

            writer.WriteStartElement("modbusEffectName")
            writer.WriteValue(movement.Stagehand.Name)
            writer.WriteEndElement()

            writer.WriteStartElement("modbusEffectID")
            writer.WriteValue(movement.Stagehand.ID.ToString)
            writer.WriteEndElement()

            writer.WriteStartElement("moveID")
            writer.WriteValue(movement.Guid.ToString)
            writer.WriteEndElement()

            Dim position As ModbusWriteCoilSpike = movement.Position
            writer.WriteStartElement("spike")

            writer.WriteStartElement("id")
            writer.WriteValue(position.ID.ToString)
            writer.WriteEndElement()

            ' Coil is read back with ParseInteger and output with ParseEnum, so the written text
            ' must stay in a form those helpers accept.
            writer.WriteStartElement("coil")
            writer.WriteValue(position.Coil)
            writer.WriteEndElement()

            writer.WriteStartElement("output")
            writer.WriteValue(position.Output)
            writer.WriteEndElement()

            writer.WriteEndElement()
        End Sub

        ''' <summary>
        ''' Stores the step so Create can attach the movement, then returns Create's result
        ''' converted to T.
        ''' </summary>
        Function Load(Of T)(ByVal e As System.Xml.Linq.XElement, ByVal params As IStagehandMoveLoadParameters) As T Implements IModbusMovementDataMapper.Load
            _sqStep = params.Owner
            Return Create(e)
        End Function

        Function Create(ByVal e As System.Xml.Linq.XElement, Optional ByVal owner As Object = Nothing) As Object Implements IModbusMovementDataMapper.Create
            Dim modbusEffectID As System.Guid
            XMLHelper.ParseGUID(modbusEffectID, e.Elements("modbusEffectID").Value)
            Dim moveID As System.Guid
            XMLHelper.ParseGUID(moveID, e.Elements("moveID").Value)

            Dim stagehand As Stagehand = Show.Stagehands.GetById(modbusEffectID)
            Dim movement As New ModbusWriteCoilMovement(stagehand, moveID)

            ' Both coil and output come from the first spike child, and First throws when there is
            ' none.
            Dim positionElement = e.Descendants("spike")

            Dim position As New ModbusWriteCoilSpike
            XMLHelper.ParseEnum(position.Output, positionElement.First.Elements("output").Value)
            XMLHelper.ParseInteger(position.Coil, positionElement.First.Elements("coil").Value)

            movement.Position = position

            ' Create relies on Load having set _sqStep.
            movement.Executor = _sqStep
            _sqStep.Children.Add(movement)

            position.IsDirty = False
            movement.IsDirty = False

            Return movement
        End Function
    End Class
End Namespace
