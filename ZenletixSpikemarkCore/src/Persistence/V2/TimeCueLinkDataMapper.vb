' Maps a cue link that fires a child cue a set delay after its parent. Save writes a fixed
' linkType tag and the delay. Create resolves both cues through Show by Double ID and builds the
' link only when both are found; otherwise it returns Nothing, which Load passes through its cast.
Imports System.Xml
Imports System.Xml.Linq
Imports Zenletix.SpikemarkCore.Persistence.V2.Models
Imports Zenletix.SpikemarkCore.Persistence.V2.Models.CueLinks

Namespace Persistence.V2
    Public Class TimeCueLinkDataMapper
        Implements ICueLinkDataMapper

        Public Property Show As Show Implements ICueLinkDataMapper.Show

        Public Sub Save(writer As XmlWriter, item As Object) Implements IDataMapper.Save
            Dim link As TimeCueLink = DirectCast(item, TimeCueLink)

            writer.WriteStartElement("linkType")
            writer.WriteValue("timeCueLink")
            writer.WriteEndElement()

            writer.WriteStartElement("delaySeconds")
            writer.WriteValue(link.DelaySeconds)
            writer.WriteEndElement()

            link.IsDirty = False
        End Sub

        Public Function Load(e As XElement) As Models.CueLinks.BaseCueLink Implements ICueLinkDataMapper.Load
            Return DirectCast(Create(e), BaseCueLink)
        End Function

        Public Function Create(e As XElement, Optional owner As Object = Nothing) As Object Implements IDataMapper.Create
            Dim cuelink As TimeCueLink = Nothing
            Dim parentID = 0.0
            Dim childID = 0.0
            ' Cue IDs are parsed as Double, so a value such as 3.5 in parentCue is looked up
            ' unchanged.
            XMLHelper.ParseDouble(parentID, e.<parentCue>.Value)
            Dim parentCue As OldCue = DirectCast(Show.OldCues.GetById(parentID), OldCue)

            XMLHelper.ParseDouble(childID, e.<childCue>.Value)
            Dim childCue As OldCue = DirectCast(Show.OldCues.GetById(childID), OldCue)

            ' Requiring both cues means a link whose parent or child ID no longer resolves loads
            ' as Nothing rather than half-built.
            If Not parentCue Is Nothing AndAlso Not childCue Is Nothing Then
                cuelink = New TimeCueLink(parentCue, childCue)
                XMLHelper.ParseDouble(cuelink.DelaySeconds, e.<delaySeconds>.Value)
            End If

            Return cuelink
        End Function
    End Class
End Namespace
