' Saves and restores a motor move: its motor, speed, acceleration, deceleration and target spike.
' Load records the owning cue, and possibly a motor, from its parameters, then Create builds the
' move and resolves the motor by ID only when none was supplied. The motor and cue live in fields
' shared by Load and Create. Create also leaves a motor it resolved in _motor, so a later direct
' Create call reuses that motor instead of reading motorID again.
Imports System.Xml
Imports System.Xml.Linq
Imports Zenletix.SpikemarkCore.Persistence.V2.Models
Namespace Persistence.V2
    Public Class MotorMoveDataMapper
        Implements IMotorMoveDataMapper

        Private _motor As Motor
        Private _oldCue As OldCue
        Public Property AmpMapper As IAmpDataMapper Implements IMotorMoveDataMapper.AmpMapper
        Public Property HzMapper As IHzDataMapper Implements IMotorMoveDataMapper.HzMapper
        Public Property Show As Show Implements IMotorMoveDataMapper.Show

        Public Sub Save(writer As XmlWriter, item As Object) Implements IDataMapper.Save
            Dim move As OldMotorMovement = DirectCast(item, OldMotorMovement)

            writer.WriteStartElement("motorName")
            writer.WriteValue(move.Stagehand.Name)
            writer.WriteEndElement() 'name

            writer.WriteStartElement("motorID")
            writer.WriteValue(move.Stagehand.ID.ToString)
            writer.WriteEndElement() 'ID

            writer.WriteStartElement("speed")
            writer.WriteValue(move.Speed)
            writer.WriteEndElement() 'speed

            writer.WriteStartElement("accel")
            writer.WriteValue(move.Acceleration)
            writer.WriteEndElement() 'accel

            writer.WriteStartElement("decel")
            writer.WriteValue(move.Deceleration)
            writer.WriteEndElement() 'decel

            writer.WriteStartElement("spike") 'spike

            writer.WriteStartElement("id")
            writer.WriteValue(move.Position.ID.ToString)
            writer.WriteEndElement() 'id

            writer.WriteStartElement("value")
            writer.WriteValue(move.Position.Value)
            writer.WriteEndElement() 'value

            writer.WriteStartElement("name")
            writer.WriteValue(move.Position.Name)
            writer.WriteEndElement() 'name

            writer.WriteEndElement() 'spike

            move.IsDirty = False
        End Sub

        Public Function Load(Of T)(ByVal e As XElement, ByVal params As IStagehandMoveLoadParameters) As T Implements IMotorMoveDataMapper.Load
            _oldCue = DirectCast(params.Owner, OldCue)
            ' params.Stagehand may be Nothing, which sends Create down the lookup-by-ID path.
            _motor = DirectCast(params.Stagehand, Motor)
            Return CType(Create(e), T)
        End Function
        Public Function Create(e As XElement, Optional owner As Object = Nothing) As Object Implements IDataMapper.Create
            Dim move As OldMotorMovement
            ' When Load supplied a motor, the motorID element is not read at all, and the
            ' three-argument constructor is used instead.
            If _motor Is Nothing Then
                Dim motorID As New Guid
                XMLHelper.ParseGUID(motorID, e.<motorID>.Value)
                _motor = DirectCast(Show.Stagehands.GetById(motorID), Motor)
                move = New OldMotorMovement(_motor, _oldCue)
            Else
                move = New OldMotorMovement(_motor, _oldCue, True)
            End If
            XMLHelper.ParseDouble(move.Speed, e.<speed>.Value)
            XMLHelper.ParseDouble(move.Acceleration, e.<accel>.Value)

            ' Deceleration is optional: with no decel element anywhere below e, the value set by
            ' the constructor is kept. Speed and accel are always parsed.
            Dim decelElement = e.Descendants("decel")
            If decelElement.Any Then
                XMLHelper.ParseDouble(move.Deceleration, decelElement.First.Value)
            End If

            Dim spikeEElements = e.Descendants("spike")
            Dim spikeID As New Guid
            XMLHelper.ParseGUID(spikeID, spikeEElements.First.Elements("id").Value)

            ' A spike the motor already owns is reused by reference, so the move points at the
            ' motor's own spike object. Only when the motor does not know the saved ID is a
            ' detached spike built, holding just the saved value.
            If _motor.GetSpikeByID(spikeID) IsNot Nothing Then
                move.Position = _motor.GetSpikeByID(spikeID)
            Else
                Dim s As New Spikes.Spike
                XMLHelper.ParseDouble(s.Value, spikeEElements.First.Elements("value").Value)
                move.Position = s
            End If

            move.MotorStateChanged()
            move.IsDirty = False
            Return move
        End Function
    End Class
End Namespace
