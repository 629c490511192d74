' Saves a preset as its description, Guid, notes, colour and the Guid of its sequence, and on load
' reconnects it to a sequence already present in the show's cues. Create returns Nothing when no
' matching sequence is found, so Load yields Nothing instead of a preset.
Namespace Persistence.V3
    Public Class PresetDataMapper3
        Implements IPresetDataMapper

        Public Property Show As Show Implements IPresetDataMapper.Show

        Public Sub Save(writer As Xml.XmlWriter, item As Object) Implements IDataMapper.Save
            Dim PST = DirectCast(item, Preset)
            writer.WriteStartElement("name")
            writer.WriteValue(PST.Description)
            writer.WriteEndElement()

            writer.WriteStartElement("id")
            writer.WriteValue(PST.Guid.ToString)
            writer.WriteEndElement()

            writer.WriteStartElement("notes")
            writer.WriteValue(PST.Notes)
            writer.WriteEndElement()

            writer.WriteStartElement("color")
            writer.WriteValue(PST.Color)
            writer.WriteEndElement()

            writer.WriteStartElement("sequenceID")
            ' Only the sequence's Guid is stored, so loading needs that sequence already present
            ' among Show.Cues.
            writer.WriteValue(PST.PresetSequence.Guid.ToString)
            writer.WriteEndElement()

            PST.IsDirty = False
        End Sub

        Public Function Load(e As Xml.Linq.XElement) As Preset Implements IPresetDataMapper.Load
            Return TryCast(Create(e), Preset)
        End Function


        ''' <summary>
        ''' Private, so outside callers reach it through Load or the IDataMapper interface.
        ''' </summary>
        Private Function Create(e As Xml.Linq.XElement, Optional owner As Object = Nothing) As Object Implements IDataMapper.Create

            '//get sequence guid
            Dim sequenceGUID As Guid
            Dim presetGUID As Guid
            ParseGUID(sequenceGUID, e.Element("sequenceID").Value)
            ParseGUID(presetGUID, e.Element("id").Value)

            '//set sequence
            Dim livingSequence As Sequence = Nothing
            For Each curItem In Show.Cues
                For Each curSubItem As Sequence In curItem.GetChildrenOfType(Of Sequence)()
                    If curSubItem.Guid = sequenceGUID Then
                        livingSequence = curSubItem
                        ' Exit For leaves only the inner loop; the outer loop keeps scanning later
                        ' cues, so a later cue with the same sequence Guid would replace this
                        ' match.
                        Exit For
                    End If
                Next
            Next

            If livingSequence Is Nothing Then
                Return Nothing
            End If

            Dim PST As New Preset(presetGUID, livingSequence)
            ' The name element fills Description, mirroring Save.
            ParseString(PST.Description, e.Element("name").Value)
            ParseString(PST.Notes, e.Element("notes").Value)
            ParseString(PST.Color, e.Element("color").Value)
            PST.IsDirty = False


            Return PST
        End Function
    End Class
End Namespace
