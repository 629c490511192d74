' Handles the completion-specific part of a cue link's XML. Save writes only the linkType tag,
' because BaseCueLinkDataMapper writes the cue IDs around it. Create reads those IDs back,
' resolves them through Show.OldCues and builds the link.
Imports Zenletix.SpikemarkCore.Persistence.V2.Models
Imports Zenletix.SpikemarkCore.Persistence.V2.Models.CueLinks

Namespace Persistence.V2
Public Class CompletionLinkDataMapper : Implements ICueLinkDataMapper


    Public Property Show As Show Implements ICueLinkDataMapper.Show

    Public Sub Save(writer As System.Xml.XmlWriter, item As Object) Implements IDataMapper.Save
        Dim link = CType(item, CompletionCueLink)
        writer.WriteStartElement("linkType")
        writer.WriteValue("completionCueLink")
        writer.WriteEndElement()

        link.IsDirty = False
    End Sub


    ''' <summary>
    ''' Load completion cue link data from XElement
    ''' </summary>
    Public Function Load(e As XElement) As BaseCueLink Implements ICueLinkDataMapper.Load
        Return CType(Create(e), BaseCueLink)
    End Function


    Private Function Create(e As XElement, Optional owner As Object = Nothing) As Object Implements IDataMapper.Create

        ' Cue IDs are read as Double, so a fractional ID such as 12.5 is kept exactly.
        Dim parentCueID As Double = 0
        Dim childCueID As Double = 0

        XMLHelper.ParseDouble(parentCueID, e.Elements(XName.Get("parentCue", "")).Value)
        Dim parentCue As OldCue = CType(Show.OldCues.GetById(parentCueID), OldCue)

        XMLHelper.ParseDouble(childCueID, e.Elements(XName.Get("childCue", "")).Value)
        Dim childCue As OldCue = CType(Show.OldCues.GetById(childCueID), OldCue)

        ' If both lookups return the same cue, or both return Nothing, the BaseCueLink constructor
        ' throws because parent and child are the same reference.
        Return New CompletionCueLink(parentCue, childCue)

    End Function
End Class
End Namespace
