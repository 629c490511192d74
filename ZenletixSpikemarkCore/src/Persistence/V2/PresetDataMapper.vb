' Writes a preset's name, description and the ID of its sequence's base cue. It rebuilds a preset
' by resolving that base cue through Show, constructing the preset on it, and then filling in the
' text fields.
Imports System.Xml
Imports System.Xml.Linq

Namespace Persistence.V2
    Public Class PresetDataMapper
        Implements IPresetDataMapper

        Public Property Show As Show Implements IPresetDataMapper.Show

        Public Sub Save(writer As XmlWriter, item As Object) Implements IDataMapper.Save
            Dim preset As Models.OldPreset = DirectCast(item, Models.OldPreset)

            writer.WriteStartElement("name")
            writer.WriteValue(preset.Name)
            writer.WriteEndElement()

            writer.WriteStartElement("description")
            writer.WriteValue(preset.Description)
            writer.WriteEndElement()

            writer.WriteStartElement("baseCue")
            writer.WriteValue(preset.PresetSequence.BaseOldCue.ID)
            writer.WriteEndElement()

            preset.IsDirty = False
        End Sub

        Function Create(e As XElement, Optional owner As Object = Nothing) As Object Implements IDataMapper.Create
            Dim baseID = 0.0
            ' The base cue ID is read as a Double, the same way the cue-link mappers read cue IDs
            ' for Show.OldCues.GetById.
            XMLHelper.ParseDouble(baseID, e.<baseCue>.Value)
            Dim baseCue As Models.OldCue = DirectCast(Show.OldCues.GetById(baseID), Models.OldCue)
            Dim p As New Models.OldPreset(baseCue)

            XMLHelper.ParseString(p.Name, e.<name>.Value)
            XMLHelper.ParseString(p.Description, e.<description>.Value)

            ' The dirty flag is cleared after Name and Description are set, so the rebuilt preset
            ' starts unmodified.
            p.IsDirty = False
            Return p
        End Function

        Public Function Load(e As XElement) As Preset Implements IPresetDataMapper.Load
            Return Nothing
        End Function
    End Class
End Namespace
