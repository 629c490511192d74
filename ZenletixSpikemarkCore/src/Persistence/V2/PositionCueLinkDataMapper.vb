' Maps a cue link that ties a child cue to a watched motor and a position. Save writes a fixed
' linkType tag, the motor's ID and name, and the position. Create resolves the parent and child
' cues by Double ID and the motor by GUID, all through Show. It builds the link only when the
' motor is found and otherwise returns Nothing, which Load passes on.
Imports System.Xml
Imports System.Xml.Linq
Imports Zenletix.SpikemarkCore.Persistence.V2.Models
Imports Zenletix.SpikemarkCore.Persistence.V2.Models.CueLinks

Namespace Persistence.V2
    Public Class PositionCueLinkDataMapper
        Implements ICueLinkDataMapper

        Public Property Show As Show Implements ICueLinkDataMapper.Show

        Public Sub Save(writer As XmlWriter, item As Object) Implements IDataMapper.Save
            Dim link As MotorPositionCueLink = DirectCast(item, MotorPositionCueLink)

            writer.WriteStartElement("linkType")
            writer.WriteValue("motorPositionCueLink")
            writer.WriteEndElement()

            writer.WriteStartElement("motorToWatch")
            writer.WriteValue(link.MotorToWatch.ID.ToString)
            writer.WriteEndElement()

            writer.WriteStartElement("motorName")
            writer.WriteValue(link.MotorToWatch.Name)
            writer.WriteEndElement()

            writer.WriteStartElement("position")
            writer.WriteValue(link.Position)
            writer.WriteEndElement()

            link.IsDirty = False
        End Sub

        Public Function Load(e As XElement) As Models.CueLinks.BaseCueLink Implements ICueLinkDataMapper.Load
            Return DirectCast(Create(e), BaseCueLink)
        End Function

        Public Function Create(e As XElement, Optional owner As Object = Nothing) As Object Implements IDataMapper.Create
            Dim cuelink As MotorPositionCueLink = Nothing
            Dim parentID = 0.0
            Dim childID = 0.0
            Dim motorID As New Guid
            Dim stagehand As Motor = Nothing

            XMLHelper.ParseDouble(parentID, e.<parentCue>.Value)
            Dim parentCue As OldCue = DirectCast(Show.OldCues.GetById(parentID), OldCue)

            XMLHelper.ParseDouble(childID, e.<childCue>.Value)
            Dim childCue As OldCue = DirectCast(Show.OldCues.GetById(childID), OldCue)

            XMLHelper.ParseGUID(motorID, e.<motorToWatch>.Value)
            ' Comparing a Guid with Nothing tests it against its default value, so the lookup runs
            ' only when a non-default GUID was read.
            If Not motorID = Nothing Then
                stagehand = DirectCast(Show.Stagehands.GetById(motorID), Motor)
            End If

            ' Only the motor decides whether a link is made; the parent and child cues go to the
            ' constructor exactly as GetById returned them.
            If Not stagehand Is Nothing Then
                cuelink = New MotorPositionCueLink(parentCue, childCue, stagehand)
                ' Position is read only once the link exists, because it is stored on the link
                ' itself.
                XMLHelper.ParseDouble(cuelink.Position, e.<position>.Value)
            End If

            Return cuelink
        End Function
    End Class
End Namespace
