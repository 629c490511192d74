' Writes a cue's identifier, number, text fields, colour and executees as XML child elements and
' rebuilds a Cue from them. Each executee is wrapped in a playbackGoTrigger element and passed to
' the playback-go trigger mapper in both directions; on load the new cue is passed to that mapper
' as the executor. Load is the public entry and goes through the private Create.
#Region "Imports"

Imports System.Xml
Imports System.Guid

#End Region ' Imports

Namespace Persistence.V3

    Public Class CueDataMapper3
        Implements ICue3DataMapper

#Region "Property Variables"

        Private _Show As Show
        Private _playbackGoTriggerDataMapper As ITriggerDataMapper

#End Region ' Property Variables

#Region "Property Procedures"

        Public Property Show As Show Implements ICue3DataMapper.Show
            Get
                Return _Show
            End Get
            Set(ByVal Value As Show)
                _Show = Value
            End Set
        End Property

        ''' <summary>
        ''' Unlike the getters in the trigger base mapper, this one stores the mapper it builds, so
        ''' the mapper is created once and keeps the Show this mapper had at that first access; a
        ''' Show set later does not reach it.
        ''' </summary>
        Public Property PlaybackGoTriggerDataMapper As ITriggerDataMapper Implements ICue3DataMapper.PlaybackGoTriggerDataMapper
            Get
                If _playbackGoTriggerDataMapper IsNot Nothing Then
                    Return _playbackGoTriggerDataMapper
                Else
                    _playbackGoTriggerDataMapper = New PlaybackGoTriggerDataMapper
                    _playbackGoTriggerDataMapper.Show = Me.Show
                    Return _playbackGoTriggerDataMapper
                End If
            End Get
            Set(ByVal Value As ITriggerDataMapper)
                _playbackGoTriggerDataMapper = Value
            End Set
        End Property

#End Region ' Property Procedures

#Region "Methods"

        ''' <summary>
        ''' Writes child elements only; the caller opens and closes the element that wraps the cue.
        ''' </summary>
        Public Sub Save(writer As XmlWriter, item As Object) Implements IDataMapper.Save

            Dim oCue As Cue = CType(item, Cue)

            writer.WriteStartElement("cueId")
            writer.WriteValue(oCue.Guid.ToString)
            writer.WriteEndElement()

            writer.WriteStartElement("cueNumber")
            writer.WriteValue(oCue.CueNumber)
            writer.WriteEndElement()

            writer.WriteStartElement("description")
            writer.WriteValue(oCue.Description)
            writer.WriteEndElement()

            writer.WriteStartElement("notes")
            writer.WriteValue(oCue.Notes)
            writer.WriteEndElement()

            writer.WriteStartElement("colour")
            writer.WriteValue(oCue.Color)
            writer.WriteEndElement()

            writer.WriteStartElement("executees")
            ' Every executee goes through the playback-go mapper, each in its own
            ' playbackGoTrigger element that Create reads back from executees.
            For Each g As IGoable In oCue.Executees
                writer.WriteStartElement("playbackGoTrigger")
                Me.PlaybackGoTriggerDataMapper.Save(writer, g)
                writer.WriteEndElement()
            Next
            writer.WriteEndElement()

            ' Set dirty flag
            oCue.IsDirty = False

        End Sub

        Public Function Load(e As XElement) As Cue Implements ICue3DataMapper.Load
            Return CType(Me.Create(e), Cue)
        End Function

        ''' <summary>
        ''' The cue is built from the parsed number and identifier first; its colour, text fields
        ''' and executees are filled in afterwards.
        ''' </summary>
        Private Function Create(e As XElement, Optional owner As Object = Nothing) As Object Implements IDataMapper.Create

            ' Parse cue ID from file
            Dim cueID As Guid
            XMLHelper.ParseGUID(cueID, e.<cueId>.Value)
            ' Parse cue number
            Dim newCueNumber As Double
            XMLHelper.ParseDouble(newCueNumber, e.<cueNumber>.Value)

            ' Create new  cue
            Dim newCue = New Cue(newCueNumber, cueID)

            ' Set cue properties
            newCue.Color = e.<colour>.Value
            newCue.Description = e.<description>.Value
            newCue.Notes = e.<notes>.Value

            ' Load cue executees
            For Each execElt As XElement In e.<executees>.<playbackGoTrigger>
                Me.PlaybackGoTriggerDataMapper.Load(execElt, newCue)
            Next execElt

            ' Cleared last, so the cue starts clean after the property sets and executee loads
            ' above.
            newCue.IsDirty = False

            ' Return the new cue
            Return newCue

        End Function

#End Region ' Methods

    End Class

End Namespace
