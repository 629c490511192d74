' Persists a playback as two elements, its colour and its number, and rebuilds it against the
' show's playback manager. Save and Create both clear the dirty flag, so a playback that was just
' saved or just loaded reads as unchanged.
Imports System.Xml.Linq

Namespace Persistence.V3
    Public Class PlaybackDataMapper
        Implements IPlaybackDataMapper
        Property Show As Show Implements IPlaybackDataMapper.Show

        Public Sub Save(writer As Xml.XmlWriter, item As Object) Implements IDataMapper.Save
            Dim playback = DirectCast(item, Playback)
            writer.WriteStartElement("playbackColor")
            writer.WriteValue(playback.Color)
            writer.WriteEndElement()
            writer.WriteStartElement("playbackNumber")
            writer.WriteValue(playback.Number)
            writer.WriteEndElement()
            playback.IsDirty = False
        End Sub


        Public Function Load(e As XElement) As Playback Implements IPlaybackDataMapper.Load
            Return Create(e)
        End Function


        Public Function Create(e As XElement, Optional owner As Object = Nothing) As Object Implements IDataMapper.Create
            ' The playback is bound to the show's playback manager at construction, so Show must
            ' be set before loading.
            Dim playback As New Playback(Show.PlaybackManager)

            Dim pbNum As Integer
            ParseInteger(pbNum, e.Elements("playbackNumber").Value)

            Dim pbColor As String = ""
            ParseString(pbColor, e.Elements("playbackColor").Value)

            playback.Number = pbNum
            playback.Color = pbColor
            playback.IsDirty = False

            Return playback
        End Function
    End Class
End Namespace
