' Saves and restores a group movement: the group's name, ID, speed and acceleration, then one
' mmMove per child motor movement, each written by MotorMoveMapper. Load stores the owning cue,
' and Create resolves the MotorGroup by gmotorID and builds an OldGroupMovement. For each mmMove,
' Create finds the group's motor whose ID matches the element's motorID and hands the element to
' MotorMoveMapper together with the cue and that motor.
Imports System.Xml
Imports System.Xml.Linq
Imports Zenletix.SpikemarkCore.Persistence.V2.Models

Namespace Persistence.V2
    Public Class GroupMoveDataMapper
        Implements IGroupMoveDataMapper

        Private _oldCue As OldCue
        Public Property MotorMoveMapper As IMotorMoveDataMapper Implements IGroupMoveDataMapper.MotorMoveMapper

        Public Sub Save(ByVal writer As XmlWriter, ByVal item As Object) Implements IGroupMoveDataMapper.Save
            Dim groupMove = DirectCast(item, OldGroupMovement)
            writer.WriteStartElement("groupName")
            writer.WriteValue(groupMove.Stagehand.Name)
            writer.WriteEndElement()

            writer.WriteStartElement("gmotorID")
            writer.WriteValue(groupMove.Stagehand.ID.ToString)
            writer.WriteEndElement()

            writer.WriteStartElement("speed")
            writer.WriteValue(groupMove.Speed)
            writer.WriteEndElement()

            writer.WriteStartElement("accel")
            writer.WriteValue(groupMove.Acceleration)
            writer.WriteEndElement()

            writer.WriteStartElement("gMotorMoves")
            For Each child In groupMove.Children
                ' Every child must be an OldMotorMovement or the DirectCast throws.
                Dim oldMotorMove As OldMotorMovement = DirectCast(child, OldMotorMovement)

                writer.WriteStartElement("mmMove")
                MotorMoveMapper.Save(writer, oldMotorMove)
                writer.WriteEndElement() 'mmMove

            Next
            writer.WriteEndElement()

        End Sub

        Public Property Show As Show Implements IGroupMoveDataMapper.Show

        Public Function Load(Of T)(e As XElement, params As IStagehandMoveLoadParameters) As T Implements IGroupMoveDataMapper.Load
            _oldCue = DirectCast(params.Owner, OldCue)
            Return Create(e)
        End Function
        Private Function Create(e As XElement, Optional owner As Object = Nothing) As Object Implements IDataMapper.Create
            Dim motorID As Guid
            XMLHelper.ParseGUID(motorID, e.Elements("gmotorID").Value)
            Dim group As MotorGroup = DirectCast(Me.Show.Stagehands.GetById(motorID), MotorGroup)

            Dim groupMovement As New OldGroupMovement(group, _oldCue, False)

            Dim moves = e.Descendants("gMotorMoves").Descendants("mmMove")
            For Each move In moves
                Dim moveMotorID As Guid

                ' The motor is identified by the motorID child inside each mmMove element.
                XMLHelper.ParseGUID(moveMotorID, move.Elements("motorID").Value)
                ' A linear search over the group's motors; a move whose motorID matches none of
                ' them is dropped without being added.
                For i = 0 To group.Motors.Count - 1
                    If group.Motors(i).ID = moveMotorID Then
                        Dim oldMotorMovement As OldMotorMovement = MotorMoveMapper.Load(Of OldMotorMovement)(move, New StagehandMoveLoadParameters(_oldCue, group.Motors(i)))
                        groupMovement.Add(oldMotorMovement)
                        ' Pushing i past the upper bound ends the loop after the first match. With
                        ' three motors and a match at i = 0, i becomes 13, Next raises it to 14,
                        ' and 14 > 2 exits.
                        i = group.Motors.Count + 10
                    End If
                Next
            Next

            Return groupMovement

        End Function
    End Class
End Namespace
