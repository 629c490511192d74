' Saves and restores an InputCueLink: a fixed linkType tag, the watched Fx's ID and name, and the
' input number. Save writes fxToWatch and fxName as empty elements when no Fx is set, and clears
' the link's dirty flag after writing. Create resolves parentCue and childCue by numeric ID from
' Show.OldCues and the watched Fx by GUID from Show.Stagehands, then builds the link and sets its
' Input.
Imports System.Xml
Imports System.Xml.Linq
Imports Zenletix.SpikemarkCore.Persistence.V2.Models
Imports Zenletix.SpikemarkCore.Persistence.V2.Models.CueLinks

Namespace Persistence.V2
    Public Class InputCueLinkDataMapper
        Implements ICueLinkDataMapper

        Public Sub Save(ByVal writer As XmlWriter, ByVal item As Object) Implements ICueLinkDataMapper.Save
            Dim link = DirectCast(item, InputCueLink)

            writer.WriteStartElement("linkType")
            ' This fixed tag names the link kind inside the saved element.
            writer.WriteValue("fxInputCueLink")
            writer.WriteEndElement()

            writer.WriteStartElement("fxToWatch")
            If link.FxToWatch IsNot Nothing Then
                writer.WriteValue(link.FxToWatch.ID.ToString)
            End If
            writer.WriteEndElement()

            writer.WriteStartElement("fxName")
            If link.FxToWatch IsNot Nothing Then
                writer.WriteValue(link.FxToWatch.Name)
            End If
            writer.WriteEndElement()

            writer.WriteStartElement("input")
            writer.WriteValue(link.Input)
            writer.WriteEndElement()

            ' Cleared once written, so a saved link no longer counts as modified.
            link.IsDirty = False
        End Sub

        Public Property Show As Show Implements ICueLinkDataMapper.Show
        Public Function Load(e As XElement) As Persistence.V2.Models.CueLinks.BaseCueLink Implements ICueLinkDataMapper.Load
            Return DirectCast(Create(e), Persistence.V2.Models.CueLinks.BaseCueLink)
        End Function

        Private Function Create(e As XElement, Optional owner As Object = Nothing) As Object Implements IDataMapper.Create
            Dim parentCueID As Double
            Dim childCueID As Double
            Dim fxToWatchID As Guid = New Guid()
            Dim fx As Fx = Nothing

            XMLHelper.ParseDouble(parentCueID, e.Elements("parentCue").Value)
            Dim parentCue As OldCue = Me.Show.OldCues.GetById(parentCueID)

            XMLHelper.ParseDouble(childCueID, e.Elements("childCue").Value)
            Dim childCue As OldCue = Me.Show.OldCues.GetById(childCueID)

            XMLHelper.ParseGUID(fxToWatchID, e.Elements("fxToWatch").Value)
            ' When the parsed ID still equals the default Guid, the lookup is skipped and the link
            ' is built with fx left as Nothing.
            If fxToWatchID <> Nothing Then
                fx = Show.Stagehands.GetById(fxToWatchID)
            End If

            Dim link As New InputCueLink(parentCue, childCue, fx)
            ' Input is read into a local, passed through ParseInteger, and assigned back to the
            ' link.
            Dim input = link.Input
            XMLHelper.ParseInteger(input, e.Elements("input").Value)
            link.Input = input

            Return link
        End Function

    End Class

End Namespace
