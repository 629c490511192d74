' Writes one motor movement, with its speed, acceleration, deceleration and target spike, and
' rebuilds it from XML. Load takes the motor and owning goable from its parameters. Create looks
' the motor up by motorID only when none was given, finds the target spike on the motor by ID or
' else builds a new Spike from the saved value, then appends the movement to the goable's
' Executees. GroupMoveDataMapper3 uses this mapper for each child of a group move.
Imports System
Imports System.Linq
Imports System.Xml
Imports System.Xml.Linq
Imports Zenletix.SpikemarkCore.Movements
Imports Zenletix.SpikemarkCore.Spikes

Namespace Persistence.V3
    Public Class MotorMoveDataMapper3
        Implements IMotorMoveDataMapper

        ''' <summary>
        ''' Motor and owner recorded by Load and used by Create; they stay on this instance until
        ''' the next Load.
        ''' </summary>
        Dim _motor As Motor
        Dim _goable As BaseGoable
        Private _AmpMapper As IAmpDataMapper
        Private _HzMapper As IHzDataMapper

        Public Property AmpMapper() As IAmpDataMapper Implements IMotorMoveDataMapper.AmpMapper
            Get
                Return _AmpMapper
            End Get
            Set(ByVal value As IAmpDataMapper)
                _AmpMapper = value
            End Set
        End Property

        Public Property HzMapper() As IHzDataMapper Implements IMotorMoveDataMapper.HzMapper
            Get
                Return _HzMapper
            End Get
            Set(ByVal value As IHzDataMapper)
                _HzMapper = value
            End Set
        End Property

        Private _Show As Show
        Public Property Show() As Show Implements IMotorMoveDataMapper.Show
            Get
                Return _Show
            End Get
            Set(ByVal value As Show)
                _Show = value
            End Set
        End Property

        ''' <summary>
        ''' Writes motorName, motorID, moveID, speed, accel, decel and spike; Create finds them by
        ''' name, and motorName is not read back.
        ''' </summary>
        Sub Save(ByVal writer As System.Xml.XmlWriter, ByVal item As Object) Implements IMotorMoveDataMapper.Save
            Dim movement As MotorMovement = item

            writer.WriteStartElement("motorName")
            writer.WriteValue(movement.Stagehand.Name)
            writer.WriteEndElement()

            writer.WriteStartElement("motorID")
            writer.WriteValue(movement.Stagehand.ID.ToString)
            writer.WriteEndElement()

            writer.WriteStartElement("moveID")
            writer.WriteValue(movement.Guid.ToString)
            writer.WriteEndElement()

            writer.WriteStartElement("speed")
            writer.WriteValue(movement.Speed)
            writer.WriteEndElement()

            writer.WriteStartElement("accel")
            writer.WriteValue(movement.Acceleration)
            writer.WriteEndElement()

            writer.WriteStartElement("decel")
            writer.WriteValue(movement.Deceleration)
            writer.WriteEndElement()

            ' The spike element nests id, value and name, so Create can reuse the motor's own
            ' spike by id or fall back to the value.
            writer.WriteStartElement("spike")

            writer.WriteStartElement("id")
            writer.WriteValue(movement.Position.ID.ToString)
            writer.WriteEndElement()

            writer.WriteStartElement("value")
            writer.WriteValue(movement.Position.Value)
            writer.WriteEndElement()

            writer.WriteStartElement("name")
            writer.WriteValue(movement.Position.Name)
            writer.WriteEndElement()

            writer.WriteEndElement()
            movement.IsDirty = False
        End Sub

        ''' <summary>
        ''' Motor comes from params.Stagehand and owner from params.Owner, and Create runs right
        ''' after, so both fields apply to this element.
        ''' </summary>
        Public Function Load(Of T)(ByVal e As System.Xml.Linq.XElement, ByVal params As IStagehandMoveLoadParameters) As T Implements IMotorMoveDataMapper.Load
            _motor = params.Stagehand
            _goable = params.Owner
            Return Create(e)
        End Function

        Function Create(ByVal e As System.Xml.Linq.XElement, Optional ByVal owner As Object = Nothing) As Object Implements IMotorMoveDataMapper.Create
            Dim moveID As System.Guid
            ' Skips the ID lookup when Load already supplied the motor, as happens for each member
            ' motor of a group move.
            If _motor Is Nothing Then
                Dim motorID As System.Guid
                XMLHelper.ParseGUID(motorID, e.Elements("motorID").Value)
                _motor = Show.Stagehands.GetById(motorID)
            End If

            XMLHelper.ParseGUID(moveID, e.Elements("moveID").Value)
            Dim movement As New MotorMovement(_motor, moveID)
            XMLHelper.ParseDouble(movement.Speed, e.Elements("speed").Value)
            XMLHelper.ParseDouble(movement.Acceleration, e.Elements("accel").Value)

            ' An element without decel keeps the constructor's deceleration; when decel is
            ' present, only the first decel descendant is used.
            Dim decel = e.Descendants("decel")
            If decel.Any Then
                XMLHelper.ParseDouble(movement.Deceleration, decel.First.Value)
            End If

            ' First throws when there is no spike element.
            Dim positionElement As XElement = e.Descendants("spike").First

            Dim positionID As System.Guid

            XMLHelper.ParseGUID(positionID, positionElement.Elements("id").Value)

            ' If the saved spike id still belongs to the motor, the movement targets that same
            ' spike object, so later edits to that spike affect this move. If the spike has been
            ' removed and value reads 1500, a new Spike with Value 1500 is used instead, and the
            ' saved name is not restored.
            If _motor.GetSpikeByID(positionID) IsNot Nothing Then
                movement.Position = _motor.GetSpikeByID(positionID)
            Else
                Dim positionSpike As New Spikes.Spike
                XMLHelper.ParseDouble(positionSpike.Value, positionElement.Elements("value").Value)
                movement.Position = positionSpike
            End If

            movement.Executor = _goable
            ' The goable must have been set by Load; the movement is registered as one of its
            ' executees.
            _goable.Executees.Add(movement)

            ' Marked clean only after every field and the executor have been set.
            movement.IsDirty = False
            Return movement

        End Function
    End Class

End Namespace
