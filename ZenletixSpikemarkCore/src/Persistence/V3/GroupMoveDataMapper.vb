' Writes group movements to XML and rebuilds them from it. GroupMoveDataMapper3 handles a group
' movement that holds one motor movement per member motor, and LockedGroupMoveDataMapper handles a
' group movement driven to a single spike. Each Save writes child elements into an element the
' caller has already opened, and each Create rebuilds the movement from such an element, finding
' stagehands through Show.Stagehands. Load must run before Create, because Load stores the owning
' step or goable in a field and Create attaches the new movement to it. GroupMoveDataMapper3 hands
' each child motor move to MotorMoveMapper, together with the new group movement and the matched
' motor.
Imports System
Imports System.Linq
Imports System.Xml
Imports System.Xml.Linq
Imports Zenletix.SpikemarkCore.Movements
Imports Zenletix.SpikemarkCore.Spikes

Namespace Persistence.V3
    Public Class GroupMoveDataMapper3
        Implements IGroupMoveDataMapper

        ''' <summary>
        ''' Owning sequence step, set only by Load; Create makes it the movement's executor and
        ''' appends the movement to its Children.
        ''' </summary>
        Dim _sqStep As SequenceStep
        Private _motorMoveMapper As IMotorMoveDataMapper
        Public Property MotorMoveMapper() As IMotorMoveDataMapper Implements IGroupMoveDataMapper.MotorMoveMapper
            Get
                ' With no mapper assigned, every read builds a new MotorMoveDataMapper3 that
                ' shares this mapper's Show, so no motor or owner state carries over from one
                ' child move to the next.
                Return If(_motorMoveMapper, New MotorMoveDataMapper3 With {.Show = Me.Show})
            End Get
            Set(ByVal value As IMotorMoveDataMapper)
                _motorMoveMapper = value
            End Set
        End Property

        Private _Show As Show

        Public Property Show() As Show Implements IGroupMoveDataMapper.Show
            Get
                Return _Show
            End Get
            Set(ByVal value As Show)
                _Show = value
            End Set
        End Property

        ''' <summary>
        ''' Writes the group's name and ID, the move ID, speed and acceleration, then a gMotorMoves
        ''' element with one mmMove wrapper per child motor movement; the caller opens the enclosing
        ''' element and closes it afterwards.
        ''' </summary>
        Sub Save(ByVal writer As System.Xml.XmlWriter, ByVal item As Object) Implements IGroupMoveDataMapper.Save
            Dim movement As GroupMovement = item

            writer.WriteStartElement("groupName")
            writer.WriteValue(movement.Stagehand.Name)
            writer.WriteEndElement()

            writer.WriteStartElement("gmotorID")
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

            writer.WriteStartElement("gMotorMoves")
            ' The loop variable's type casts each child, so every entry in Children must be a
            ' MotorMovement.
            For Each mm As MotorMovement In movement.Children
                writer.WriteStartElement("mmMove")
                MotorMoveMapper.Save(writer, mm)
                writer.WriteEndElement()
            Next
            writer.WriteEndElement()
        End Sub

        ''' <summary>
        ''' Stores the owning step from params, then returns Create's Object result converted to T.
        ''' </summary>
        Function Load(Of T)(ByVal e As System.Xml.Linq.XElement, ByVal params As IStagehandMoveLoadParameters) As T Implements IGroupMoveDataMapper.Load
            _sqStep = params.Owner
            Return Create(e)
        End Function

        Function Create(ByVal e As System.Xml.Linq.XElement, Optional ByVal owner As Object = Nothing) As Object Implements IGroupMoveDataMapper.Create
            Dim gMotorID As System.Guid
            XMLHelper.ParseGUID(gMotorID, e.Elements("gmotorID").Value)
            Dim moveID As System.Guid
            XMLHelper.ParseGUID(moveID, e.Elements("moveID").Value)

            ' The group is found by the saved gmotorID; the groupName element is not read back.
            Dim mg As MotorGroup = Show.Stagehands.GetById(gMotorID)
            Dim movement As New GroupMovement(mg, moveID, False)

            ' Descendants searches at any depth, so mmMove elements are found even when nested
            ' deeper than directly under gMotorMoves.
            Dim motorMoveElement = e.Descendants("gMotorMoves")

            For Each element As XElement In motorMoveElement.Descendants("mmMove")
                Dim motorID As System.Guid
                XMLHelper.ParseGUID(motorID, element.Elements("motorID").Value)
                ' Finds the group member whose ID equals the child's motorID, and a child whose
                ' motor is no longer in the group matches nothing and is dropped. For example,
                ' with motors A, B and C and a saved child for B, the match happens at index 1 and
                ' the loop then ends.
                For index As Integer = 0 To mg.Motors.Count - 1
                    If mg.Motors(index).ID = motorID Then
                        ' The motor mapper receives the new group movement and the matched member
                        ' motor, so each loaded child is tied to this movement and this motor.
                        MotorMoveMapper.Load(Of MotorMovement)(element, New StagehandMoveLoadParameters3(movement, mg.Motors(index)))
                        ' Setting index past Count ends the For loop after the first match.
                        index = mg.Motors.Count + 10
                    End If
                Next
            Next

            movement.Executor = _sqStep
            ' _sqStep is set only in Load, so calling Create without a prior Load fails here.
            _sqStep.Children.Add(movement)
            ' Cleared last, after the children and executor are attached, so the loaded movement
            ' starts out marked unchanged.
            movement.IsDirty = False

            Return movement

        End Function
    End Class

    Public Class LockedGroupMoveDataMapper
        Implements ILockedGroupMoveDataMapper

        ''' <summary>
        ''' Both fields are overwritten on every Load; when params carries no stagehand, Create
        ''' finds _group from gmotorID.
        ''' </summary>
        Dim _group As MotorGroup
        Dim _goable As BaseGoable

        Private _Show As Show
        Public Property Show() As Show Implements ILockedGroupMoveDataMapper.Show
            Get
                Return _Show
            End Get
            Set(ByVal value As Show)
                _Show = value
            End Set
        End Property

        ''' <summary>
        ''' Writes the same header as the plain group move plus deceleration, then a spike element
        ''' holding the target position's id, value and name, and marks the movement clean once it
        ''' is written.
        ''' </summary>
        Sub Save(ByVal writer As System.Xml.XmlWriter, ByVal item As Object) Implements ILockedGroupMoveDataMapper.Save
            Dim movement As LockedGroupMovement = item

            writer.WriteStartElement("groupName")
            writer.WriteValue(movement.Stagehand.Name)
            writer.WriteEndElement()

            writer.WriteStartElement("gmotorID")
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

        Public Function Load(ByVal e As System.Xml.Linq.XElement, ByVal params As IStagehandMoveLoadParameters) As LockedGroupMovement Implements ILockedGroupMoveDataMapper.Load
            _group = params.Stagehand
            _goable = params.Owner
            Return Create(e)
        End Function

        Function Create(ByVal e As System.Xml.Linq.XElement, Optional ByVal owner As Object = Nothing) As Object Implements ILockedGroupMoveDataMapper.Create
            Dim moveID As System.Guid
            ' Looks the group up by ID only when Load did not supply one.
            If _group Is Nothing Then
                Dim gMotorID As System.Guid
                XMLHelper.ParseGUID(gMotorID, e.Elements("gmotorID").Value)
                _group = Show.Stagehands.GetById(gMotorID)
            End If

            XMLHelper.ParseGUID(moveID, e.Elements("moveID").Value)
            Dim movement As New LockedGroupMovement(_group, moveID)
            XMLHelper.ParseDouble(movement.Speed, e.Elements("speed").Value)
            XMLHelper.ParseDouble(movement.Acceleration, e.Elements("accel").Value)

            ' decel is optional, so an element without it leaves Deceleration at whatever the
            ' constructor set.
            Dim decel = e.Descendants("decel")
            If decel.Any Then
                XMLHelper.ParseDouble(movement.Deceleration, decel.First.Value)
            End If

            ' First throws when there is no spike element, so every locked group move needs one.
            Dim positionElement As XElement = e.Descendants("spike").First

            Dim positionID As System.Guid

            XMLHelper.ParseGUID(positionID, positionElement.Elements("id").Value)

            ' A spike id that the group still knows reuses that spike object; otherwise a new
            ' Spike is built that holds only the saved value. For example, if the saved spike was
            ' removed from the group and its value element reads 250, the move targets a fresh
            ' Spike whose Value is 250, and the saved name is not restored.
            If _group.GetSpikeByID(positionID) IsNot Nothing Then
                movement.Position = _group.GetSpikeByID(positionID)
            Else
                Dim positionSpike As New Spikes.Spike
                XMLHelper.ParseDouble(positionSpike.Value, positionElement.Elements("value").Value)
                movement.Position = positionSpike
            End If

            movement.Executor = _goable
            ' Appending to the goable's Executees registers the movement under it; _goable comes
            ' only from Load.
            _goable.Executees.Add(movement)

            movement.IsDirty = False
            Return movement

        End Function
    End Class
End Namespace
