' Serializes a Sequence to XML and rebuilds it, giving each child step or trigger to a per-type
' mapper under a wrapping tag that Create uses on the way back. Save writes the number, the id and
' an executees list, and Create reads those same tags in that order before restoring children.
' Load stores the executor in a field before calling Create, which then attaches it to the new
' sequence. A second small class bundles a stagehand with its owning goable for move loading.
Imports Zenletix.SpikemarkCore.Triggers

Namespace Persistence.V3
    Public Class SequenceDataMapper
        Implements ISequenceDataMapper

        ''' <summary>
        ''' Set by Load and read by Create, so Create called on its own uses whatever executor the
        ''' last Load stored, or Nothing before any Load.
        ''' </summary>
        Dim _executor As IGoable
        Public Property Show As Show Implements ISequenceDataMapper.Show
        Public Property SequenceStepDataMapper As ISequenceStepDataMapper Implements ISequenceDataMapper.SequenceStepDataMapper
            Get
                ' With no mapper assigned, each read builds a new default mapper carrying the Show
                ' current at that moment, so a later change to Show reaches later reads.
                Return If(_sequenceStepDataMapper, New SequenceStepDataMapper() With {.Show = Show})
            End Get
            Set(ByVal value As ISequenceStepDataMapper)
                _sequenceStepDataMapper = value
            End Set
        End Property
        Dim _sequenceStepDataMapper As ISequenceStepDataMapper

        Public Property DelayTriggerDataMapper As ITriggerDataMapper Implements ISequenceDataMapper.DelayTriggerDataMapper
            Get
                Return If(_delayTriggerDataMapper, New DelayTriggerDataMapper() With {.Show = Show})
            End Get
            Set(ByVal value As ITriggerDataMapper)
                _delayTriggerDataMapper = value
            End Set
        End Property
        Dim _delayTriggerDataMapper As ITriggerDataMapper

        Public Property PositionTriggerDataMapper As ITriggerDataMapper Implements ISequenceDataMapper.PositionTriggerDataMapper
            Get
                Return If(_positionTriggerDataMapper, New PositionTriggerDataMapper() With {.Show = Show})
            End Get
            Set(ByVal value As ITriggerDataMapper)
                _positionTriggerDataMapper = value
            End Set
        End Property
        Dim _positionTriggerDataMapper As ITriggerDataMapper

        Public Property FxInputTriggerDataMapper As ITriggerDataMapper Implements ISequenceDataMapper.FxInputTriggerDataMapper
            Get
                Return If(_fxInputTriggerDataMapper, New FxInputTriggerDataMapper() With {.Show = Show})
            End Get
            Set(ByVal value As ITriggerDataMapper)
                _fxInputTriggerDataMapper = value
            End Set
        End Property
        Dim _fxInputTriggerDataMapper As ITriggerDataMapper

        Public Property StateTriggerDataMapper As ITriggerDataMapper Implements ISequenceDataMapper.StateTriggerDataMapper
            Get
                Return If(_stateTriggerDataMapper, New StateTriggerDataMapper() With {.Show = Show})
            End Get
            Set(ByVal value As ITriggerDataMapper)
                _stateTriggerDataMapper = value
            End Set
        End Property
        Dim _stateTriggerDataMapper As ITriggerDataMapper

        ''' <summary>
        ''' Casts item to Sequence, so any other type raises InvalidCastException before anything is
        ''' written.
        ''' </summary>
        Public Sub Save(writer As Xml.XmlWriter, item As Object) Implements IDataMapper.Save
            Dim currentSequence = DirectCast(item, Sequence)
            ' This tag text must match the one Create reads, or the number is lost on load.
            writer.WriteStartElement("sequenecNumber")
            writer.WriteValue(currentSequence.SequenceNumber)
            writer.WriteEndElement()
            writer.WriteStartElement("sequenceId")
            writer.WriteValue(currentSequence.Guid.ToString())
            writer.WriteEndElement()
            writer.WriteStartElement("executees")
            ' Each TypeOf check is independent, and a child matching none of the five types is
            ' written nowhere and will be missing after a reload.
            For Each child As Object In currentSequence.Children
                If TypeOf child Is SequenceStep Then
                    writer.WriteStartElement("sequenceStep")
                    SequenceStepDataMapper.Save(writer, child)
                    writer.WriteEndElement()
                End If
                If TypeOf child Is DelayTrigger Then
                    writer.WriteStartElement("delayTrigger")
                    DelayTriggerDataMapper.Save(writer, child)
                    writer.WriteEndElement()
                End If
                If TypeOf child Is StateTrigger Then
                    writer.WriteStartElement("stateTrigger")
                    StateTriggerDataMapper.Save(writer, child)
                    writer.WriteEndElement()
                End If
                If TypeOf child Is PositionTrigger Then
                    writer.WriteStartElement("positionTrigger")
                    PositionTriggerDataMapper.Save(writer, child)
                    writer.WriteEndElement()
                End If
                If TypeOf child Is FxInputTrigger Then
                    writer.WriteStartElement("fxInputTrigger")
                    FxInputTriggerDataMapper.Save(writer, child)
                    writer.WriteEndElement()
                End If
            Next
            writer.WriteEndElement()
            ' Cleared only after the whole sequence is written, so a writer exception leaves the
            ' sequence still marked dirty.
            currentSequence.IsDirty = False
        End Sub

        ''' <summary>
        ''' The executor has to be stored before Create runs, because Create copies _executor into
        ''' the new sequence rather than taking it as an argument.
        ''' </summary>
        Public Function Load(e As XElement, executor As IGoable) As Sequence Implements ISequenceDataMapper.Load
            _executor = executor
            Return DirectCast(Create(e, Nothing), Sequence)
        End Function
        Public Function Create(e As XElement, Optional owner As Object = Nothing) As Object Implements IDataMapper.Create
            Dim sequenceGuid As Guid
            ' The Visual Basic Value on an element sequence gives the first match's text, or
            ' Nothing when the tag is absent, and that is passed straight to the parser.
            XMLHelper.ParseGUID(sequenceGuid, e.Elements("sequenceId").Value)
            Dim loadedSequence As New Sequence(sequenceGuid)
            Dim sequenceNumber As Integer
            XMLHelper.ParseInteger(sequenceNumber, e.Elements("sequenecNumber").Value)
            loadedSequence.SequenceNumber = sequenceNumber
            ' Set before any children load, so child mappers handed loadedSequence can already see
            ' its executor.
            loadedSequence.Executor = _executor
            ' Children are restored in the order Save wrote them, each by the mapper for its tag:
            ' steps and delay, state, position and effects-input triggers.
            For Each subElement As XElement In e.Elements("executees").Elements()
                ' Compares the full name string and has no Case Else, so an unknown or namespaced
                ' tag is skipped without error.
                Select Case subElement.Name.ToString()
                    Case "sequenceStep"
                        SequenceStepDataMapper.Load(subElement, loadedSequence)
                    Case "delayTrigger"
                        DelayTriggerDataMapper.Load(subElement, loadedSequence)
                    Case "stateTrigger"
                        StateTriggerDataMapper.Load(subElement, loadedSequence)
                    Case "positionTrigger"
                        PositionTriggerDataMapper.Load(subElement, loadedSequence)
                    Case "fxInputTrigger"
                        FxInputTriggerDataMapper.Load(subElement, loadedSequence)
                End Select
            Next
            ' Reset after all children are attached, so a freshly loaded sequence reports no
            ' unsaved changes whatever the assignments above did to the flag.
            loadedSequence.IsDirty = False
            Return loadedSequence
        End Function
    End Class

    ''' <summary>
    ''' Carries the stagehand and its owner as one argument for interface-based loading.
    ''' </summary>
    Public Class StagehandMoveLoadParameters3
        Implements IStagehandMoveLoadParameters

        Public Sub New(goable As BaseGoable, stagehand As Stagehand)
            Me.Stagehand = stagehand
            ' The goable is kept under the interface's Object-typed Owner, so readers must cast it
            ' back themselves.
            Owner = goable
        End Sub

        Public Property Stagehand As Stagehand Implements IStagehandMoveLoadParameters.Stagehand
        Public Property Owner As Object Implements IStagehandMoveLoadParameters.Owner

    End Class

End Namespace
