' Saves and loads cue links by handling the fields every link shares and passing the type-specific
' part to one of four sub-mappers. Save writes the parent and child cue IDs, then lets the
' sub-mapper for the link's LinkType add its own elements. Create picks the sub-mapper from the
' saved linkType text. Show and the four sub-mapper properties must be set before either method is
' used.
Imports Zenletix.SpikemarkCore.Persistence.V2.Models.CueLinks
Namespace Persistence.V2
Public Class BaseCueLinkDataMapper : Implements IBaseCueLinkDataMapper


    Public Property Show As Show Implements IBaseCueLinkDataMapper.Show
    Public Property CompletionLinkDataMapper As ICueLinkDataMapper Implements IBaseCueLinkDataMapper.CompletionLinkDataMapper
    Public Property PositionLinkDataMapper As ICueLinkDataMapper Implements IBaseCueLinkDataMapper.PositionLinkDataMapper
    Public Property TimeLinkDataMapper As ICueLinkDataMapper Implements IBaseCueLinkDataMapper.TimeLinkDataMapper
    Public Property InputLinkDataMapper As ICueLinkDataMapper Implements IBaseCueLinkDataMapper.InputLinkDataMapper

    Public Sub Save(writer As System.Xml.XmlWriter, item As Object) Implements IDataMapper.Save

        Dim link = CType(item, BaseCueLink)
        ' A link whose IsActive is False writes no elements at all.
        If link.IsActive Then

            writer.WriteStartElement("parentCue")
            writer.WriteValue(link.ParentOldCue.ID)
            writer.WriteEndElement()

            writer.WriteStartElement("childCue")
            writer.WriteValue(link.ChildOldCue.ID)
            writer.WriteEndElement()

            ' A LinkType outside these four cases gets only the parent and child IDs written.
            Select Case link.LinkType
                Case CueLinkType.completion
                    CompletionLinkDataMapper.Save(writer, link)
                Case CueLinkType.position
                    PositionLinkDataMapper.Save(writer, link)
                Case CueLinkType.time
                    TimeLinkDataMapper.Save(writer, link)
                Case CueLinkType.input
                    InputLinkDataMapper.Save(writer, link)
            End Select

        End If
    End Sub

    ''' <summary>
    ''' Load cue link data from XElement
    ''' </summary>
    Public Function Load(e As XElement) As BaseCueLink Implements IBaseCueLinkDataMapper.Load
        Return CType(Create(e), BaseCueLink)
    End Function

    Private Function Create(e As XElement, Optional owner As Object = Nothing) As Object Implements IDataMapper.Create

        Dim baseLink As BaseCueLink = Nothing
        Dim linkType As String = e.Elements(XName.Get("linkType", "")).Value

        Select Case linkType
            Case "completionCueLink"
                ' Each sub-mapper is handed this Show before loading, because the completion
                ' mapper, for one, resolves cue IDs through Show.OldCues.
                CompletionLinkDataMapper.Show = Show
                baseLink = CompletionLinkDataMapper.Load(e)
            Case "motorPositionCueLink"
                PositionLinkDataMapper.Show = Show
                baseLink = PositionLinkDataMapper.Load(e)
            Case "timeCueLink"
                TimeLinkDataMapper.Show = Show
                baseLink = TimeLinkDataMapper.Load(e)
            Case "fxInputCueLink"
                InputLinkDataMapper.Show = Show
                baseLink = InputLinkDataMapper.Load(e)
            ' A missing or unrecognised linkType leaves baseLink as Nothing, and that Nothing is
            ' returned to the caller.
            Case Else
        End Select


        ' Clearing IsDirty keeps a link just read from file from counting as an unsaved change.
        If baseLink IsNot Nothing Then baseLink.IsDirty = False

        Return baseLink
    End Function

End Class
End Namespace
