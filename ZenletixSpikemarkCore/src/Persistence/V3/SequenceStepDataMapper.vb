' Writes a sequence step and its children to XML and rebuilds them, and does the same for state
' triggers. Save emits the step number, the step Guid and an executees element, then hands each
' child to the mapper for its runtime kind under a tag that Create later switches on, so the tag
' strings in Save and Create must stay paired. Each mapper property returns an injected instance
' or builds a default carrying the current Show. Load stores the executor before calling Create,
' which reads it to attach the new step to a parent sequence. The state trigger mapper writes its
' two own fields and then hands the rest to its base mapper.
Imports System.Xml
Imports Zenletix.SpikemarkCore.Movements
Imports Zenletix.SpikemarkCore.Triggers
Imports Zenletix.SpikemarkCore.SpikemarkActions

Namespace Persistence.V3
    Public Class SequenceStepDataMapper
        Implements ISequenceStepDataMapper

        ''' <summary>
        ''' Set only by Load and read by Create; calling Create directly reuses whatever executor
        ''' the previous Load left, or Nothing if none ran.
        ''' </summary>
        Dim _executor As IGoable
        ''' <summary>
        ''' Handed to every default mapper the properties build, so it should be set before saving
        ''' or loading when those defaults are used.
        ''' </summary>
        Private _Show As Show

        ''' <summary>
        ''' Optional overrides; while one stays Nothing its property falls back to a default mapper.
        ''' </summary>
        Private _motorMoveDataMapper As IMotorMoveDataMapper
        Private _fxMoveDataMapper As IFxMoveDataMapper
        Private _messengerMoveDataMapper As IMessengerMoveDataMapper
        Private _oscMoveDataMapper As IOSCMovementDataMapper
        Private _modbusWriteCoilMoveDataMapper As IModbusMovementDataMapper
        Private _groupMoveDataMapper As IGroupMoveDataMapper
        Private _lockedGroupMoveDataMapper As ILockedGroupMoveDataMapper
        Private _delayTriggerDataMapper As ITriggerDataMapper
        Private _positionTriggerDataMapper As ITriggerDataMapper
        Private _fxInputTriggerDataMapper As ITriggerDataMapper
        Private _stateTriggerDataMapper As ITriggerDataMapper
        Private _motorUpdateActionDataMapper As IMotorUpdateActionDataMapper
        Private _motorMethodActionDataMapper As IMotorMethodActionDataMapper
        Private _playbackUpdateActionDataMapper As IPlaybackUpdateActionDataMapper

        Public Property Show As Show Implements ISequenceStepDataMapper.Show
            Get
                Return _Show
            End Get
            Set(value As Show)
                _Show = value
            End Set
        End Property

        Public Property MotorMoveDataMapper As IMotorMoveDataMapper Implements ISequenceStepDataMapper.MotorMoveDataMapper
            Get
                ' The getter never stores the default in the field, so while no mapper is injected
                ' each read builds a new instance with the Show current at that moment; in Save
                ' that means one new mapper per matching child.
                MotorMoveDataMapper = If(_motorMoveDataMapper, New MotorMoveDataMapper3 With {.Show = Show})
            End Get
            Set(value As IMotorMoveDataMapper)
                _motorMoveDataMapper = value
            End Set
        End Property

        Public Property FxMoveDataMapper As IFxMoveDataMapper Implements ISequenceStepDataMapper.FxMoveDataMapper
            Get
                FxMoveDataMapper = If(_fxMoveDataMapper, New FxMoveDataMapper3 With {.Show = Show})
            End Get
            Set(value As IFxMoveDataMapper)
                _fxMoveDataMapper = value
            End Set
        End Property

        Public Property MessengerMoveDataMapper As IMessengerMoveDataMapper Implements ISequenceStepDataMapper.MessengerMoveDataMapper
            Get
                MessengerMoveDataMapper = If(_messengerMoveDataMapper, New MessengerMoveDataMapper3 With {.Show = Show})
            End Get
            Set(value As IMessengerMoveDataMapper)
                _messengerMoveDataMapper = value
            End Set
        End Property

        Public Property OSCMoveDataMapper As IOSCMovementDataMapper Implements ISequenceStepDataMapper.OSCMoveDataMapper
            Get
                OSCMoveDataMapper = If(_oscMoveDataMapper, New OSCMessengerMoveDataMapper3 With {.Show = Show})
            End Get
            Set(value As IOSCMovementDataMapper)
                _oscMoveDataMapper = value
            End Set
        End Property

        Public Property ModbusWriteCoilMoveDataMapper As IModbusMovementDataMapper Implements ISequenceStepDataMapper.ModbusWriteCoilMoveDataMapper
            Get
                ModbusWriteCoilMoveDataMapper = If(_modbusWriteCoilMoveDataMapper, New ModbusWriteCoilMoveDataMapper3 With {.Show = Show})
            End Get
            Set(value As IModbusMovementDataMapper)
                _modbusWriteCoilMoveDataMapper = value
            End Set
        End Property

        Public Property GroupMoveDataMapper As IGroupMoveDataMapper Implements ISequenceStepDataMapper.GroupMoveDataMapper
            Get
                GroupMoveDataMapper = If(_groupMoveDataMapper, New GroupMoveDataMapper3 With {.Show = Show})
            End Get
            Set(value As IGroupMoveDataMapper)
                _groupMoveDataMapper = value
            End Set
        End Property

        Public Property LockedGroupMoveDataMapper As ILockedGroupMoveDataMapper Implements ISequenceStepDataMapper.LockedGroupMoveDataMapper
            Get
                LockedGroupMoveDataMapper = If(_lockedGroupMoveDataMapper, New LockedGroupMoveDataMapper() With {.Show = Show})
            End Get
            Set(value As ILockedGroupMoveDataMapper)
                _lockedGroupMoveDataMapper = value
            End Set
        End Property

        Public Property DelayTriggerDataMapper As ITriggerDataMapper Implements ISequenceStepDataMapper.DelayTriggerDataMapper
            Get
                ' The four trigger properties share the ITriggerDataMapper type, so the compiler
                ' cannot tell one trigger mapper from another when a value is injected.
                DelayTriggerDataMapper = If(_delayTriggerDataMapper, New DelayTriggerDataMapper With {.Show = Show})
            End Get
            Set(value As ITriggerDataMapper)
                _delayTriggerDataMapper = value
            End Set
        End Property

        Public Property PositionTriggerDataMapper As ITriggerDataMapper Implements ISequenceStepDataMapper.PositionTriggerDataMapper
            Get
                PositionTriggerDataMapper = If(_positionTriggerDataMapper, New PositionTriggerDataMapper With {.Show = Show})
            End Get
            Set(value As ITriggerDataMapper)
                _positionTriggerDataMapper = value
            End Set
        End Property

        Public Property FxInputTriggerDataMapper As ITriggerDataMapper Implements ISequenceStepDataMapper.FxInputTriggerDataMapper
            Get
                FxInputTriggerDataMapper = If(_fxInputTriggerDataMapper, New FxInputTriggerDataMapper With {.Show = Show})
            End Get
            Set(value As ITriggerDataMapper)
                _fxInputTriggerDataMapper = value
            End Set
        End Property

        Public Property StateTriggerDataMapper As ITriggerDataMapper Implements ISequenceStepDataMapper.StateTriggerDataMapper
            Get
                StateTriggerDataMapper = If(_stateTriggerDataMapper, New StateTriggerDataMapper With {.Show = Show})
            End Get
            Set(value As ITriggerDataMapper)
                _stateTriggerDataMapper = value
            End Set
        End Property

        Public Property MotorUpdateActionDataMapper As IMotorUpdateActionDataMapper Implements ISequenceStepDataMapper.MotorUpdateActionDataMapper
            Get
                MotorUpdateActionDataMapper = If(_motorUpdateActionDataMapper, New MotorUpdateActionDataMapper With {.Show = Show})
            End Get
            Set(value As IMotorUpdateActionDataMapper)
                _motorUpdateActionDataMapper = value
            End Set
        End Property

        Public Property MotorMethodActionDataMapper As IMotorMethodActionDataMapper Implements ISequenceStepDataMapper.MotorMethodActionDataMapper
            Get
                MotorMethodActionDataMapper = If(_motorMethodActionDataMapper, New MotorMethodActionDataMapper With {.Show = Show})
            End Get
            Set(value As IMotorMethodActionDataMapper)
                _motorMethodActionDataMapper = value
            End Set
        End Property

        Public Property PlaybackUpdateActionDataMapper As IPlaybackUpdateActionDataMapper Implements ISequenceStepDataMapper.PlaybackUpdateActionDataMapper
            Get
                PlaybackUpdateActionDataMapper = If(_playbackUpdateActionDataMapper, New PlaybackUpdateActionDataMapper With {.Show = Show})
            End Get
            Set(value As IPlaybackUpdateActionDataMapper)
                _playbackUpdateActionDataMapper = value
            End Set
        End Property

        ''' <summary>
        ''' Expects item to be a SequenceStep; the implicit conversion below throws
        ''' InvalidCastException for anything else. Only child elements are written, so the caller
        ''' must already have opened the element that wraps the step.
        ''' </summary>
        Public Sub Save(writer As XmlWriter, item As Object) Implements IDataMapper.Save
            Dim sst As SequenceStep = item
            ' Example: a step numbered 3.5 is written as a stepNumber element holding 3.5,
            ' followed by its Guid in string form as stepId.
            writer.WriteStartElement("stepNumber")
            writer.WriteValue(sst.StepNumber)
            writer.WriteEndElement()
            writer.WriteStartElement("stepId")
            writer.WriteValue(sst.Guid.ToString)
            writer.WriteEndElement()
            writer.WriteStartElement("executees")
            ' Each test is a separate If rather than ElseIf, so a child matching more than one
            ' type would be written once per matching tag, and a child matching none is left out
            ' of the file without error.
            For Each ex In sst.Children
                ' Group and locked-group movements are excluded here so they are written only
                ' under their own tags below and not also as plain motor movements.
                If TypeOf ex Is MotorMovement And Not TypeOf ex Is GroupMovement And Not TypeOf ex Is LockedGroupMovement Then
                    writer.WriteStartElement("motorMovement")
                    MotorMoveDataMapper.Save(writer, ex)
                    writer.WriteEndElement()
                End If
                If TypeOf ex Is FxMovement Then
                    writer.WriteStartElement("fxMovement")
                    FxMoveDataMapper.Save(writer, ex)
                    writer.WriteEndElement()
                End If
                If TypeOf ex Is MessengerMovement Then
                    writer.WriteStartElement("messengerMovement")
                    MessengerMoveDataMapper.Save(writer, ex)
                    writer.WriteEndElement()
                End If
                If TypeOf ex Is OSCMessengerMovement Then
                    writer.WriteStartElement("oscMessageMovement")
                    OSCMoveDataMapper.Save(writer, ex)
                    writer.WriteEndElement()
                End If
                If TypeOf ex Is ModbusWriteCoilMovement Then
                    writer.WriteStartElement("modbusWriteCoilMovement")
                    ModbusWriteCoilMoveDataMapper.Save(writer, ex)
                    writer.WriteEndElement()
                End If
                If TypeOf ex Is GroupMovement Then
                    writer.WriteStartElement("groupMovement")
                    GroupMoveDataMapper.Save(writer, ex)
                    writer.WriteEndElement()
                End If
                If TypeOf ex Is LockedGroupMovement Then
                    writer.WriteStartElement("lockedGroupMovement")
                    LockedGroupMoveDataMapper.Save(writer, ex)
                    writer.WriteEndElement()
                End If
                ' Example: a DelayTrigger child becomes a delayTrigger element whose contents come
                ' from DelayTriggerDataMapper, and Create routes that tag back to the same mapper.
                If TypeOf ex Is DelayTrigger Then
                    writer.WriteStartElement("delayTrigger")
                    DelayTriggerDataMapper.Save(writer, ex)
                    writer.WriteEndElement()
                End If
                If TypeOf ex Is PositionTrigger Then
                    writer.WriteStartElement("positionTrigger")
                    PositionTriggerDataMapper.Save(writer, ex)
                    writer.WriteEndElement()
                End If
                If TypeOf ex Is FxInputTrigger Then
                    writer.WriteStartElement("fxInputTrigger")
                    FxInputTriggerDataMapper.Save(writer, ex)
                    writer.WriteEndElement()
                End If
                If TypeOf ex Is StateTrigger Then
                    writer.WriteStartElement("stateTrigger")
                    StateTriggerDataMapper.Save(writer, ex)
                    writer.WriteEndElement()
                End If
                If TypeOf ex Is MotorUpdateAction Then
                    writer.WriteStartElement("motorUpdateAction")
                    MotorUpdateActionDataMapper.Save(writer, ex)
                    writer.WriteEndElement()
                End If
                If TypeOf ex Is MotorMethodAction Then
                    writer.WriteStartElement("motorMethodAction")
                    MotorMethodActionDataMapper.Save(writer, ex)
                    writer.WriteEndElement()
                End If
                If TypeOf ex Is PlaybackUpdateAction Then
                    writer.WriteStartElement("playbackUpdateAction")
                    PlaybackUpdateActionDataMapper.Save(writer, ex)
                    writer.WriteEndElement()
                End If
            Next
            ' Closes executees. The step is marked clean only after every child was written, so an
            ' exception part way through leaves it dirty.
            writer.WriteEndElement()
            sst.IsDirty = False
        End Sub

        ''' <summary>
        ''' Order matters: the executor must be stored before Create runs, since Create reads it to
        ''' decide whether to attach the step.
        ''' </summary>
        Public Function Load(e As XElement, executor As IGoable) As SequenceStep Implements ISequenceStepDataMapper.Load
            _executor = executor
            Return CType(Create(e), SequenceStep)
        End Function

        ''' <summary>
        ''' The parent comes only from _executor, never from this parameter.
        ''' </summary>
        Public Function Create(e As XElement, Optional owner As Object = Nothing) As Object Implements IDataMapper.Create 'owner not needed
            Dim stepId As Guid
            ' The Visual Basic Value extension on Elements yields the first matching element's
            ' text, or Nothing when the element is absent, and that is what the parse helpers
            ' receive for a missing stepId or stepNumber.
            XMLHelper.ParseGUID(stepId, e.Elements("stepId").Value)
            ' The step keeps the Guid it was saved with rather than getting a new one.
            Dim sst As New SequenceStep(stepId)
            With sst
                XMLHelper.ParseDouble(.StepNumber, e.Elements("stepNumber").Value)
                ' Children are read back in the order Save wrote them, each by the mapper for its
                ' tag. Movements get the new step wrapped in load parameters as their owner;
                ' triggers and actions get the step itself as their executor.
                For Each x In e.Elements("executees").Elements()
                    ' Tags not listed here fall through without error and are dropped. The value
                    ' returned by each Load is not kept, so a child reaches the step only through
                    ' the owner or executor passed in.
                    Select Case x.Name.ToString()
                        Case "motorMovement"
                            MotorMoveDataMapper.Load(Of MotorMovement)(x, New StagehandMoveLoadParameters3(sst, Nothing))
                        Case "fxMovement"
                            FxMoveDataMapper.Load(Of FxMovement)(x, New StagehandMoveLoadParameters3(sst, Nothing))
                        Case "messengerMovement"
                            MessengerMoveDataMapper.Load(Of MessengerMovement)(x, New StagehandMoveLoadParameters3(sst, Nothing))
                        Case "oscMessageMovement"
                            OSCMoveDataMapper.Load(Of OSCMessengerMovement)(x, New StagehandMoveLoadParameters3(sst, Nothing))
                        Case "modbusWriteCoilMovement"
                            ModbusWriteCoilMoveDataMapper.Load(Of ModbusWriteCoilMovement)(x, New StagehandMoveLoadParameters3(sst, Nothing))
                        Case "groupMovement"
                            GroupMoveDataMapper.Load(Of GroupMovement)(x, New StagehandMoveLoadParameters3(sst, Nothing))
                        Case "lockedGroupMovement"
                            LockedGroupMoveDataMapper.Load(x, New StagehandMoveLoadParameters3(sst, Nothing))
                        Case "delayTrigger"
                            DelayTriggerDataMapper.Load(x, sst)
                        Case "stateTrigger"
                            StateTriggerDataMapper.Load(x, sst)
                        Case "positionTrigger"
                            PositionTriggerDataMapper.Load(x, sst)
                        Case "fxInputTrigger"
                            FxInputTriggerDataMapper.Load(x, sst)
                        Case "motorUpdateAction"
                            MotorUpdateActionDataMapper.Load(x, sst)
                        Case "motorMethodAction"
                            MotorMethodActionDataMapper.Load(x, sst)
                        Case "playbackUpdateAction"
                            PlaybackUpdateActionDataMapper.Load(x, sst)
                    End Select
                Next

                ' A Nothing executor or one that is not a Sequence leaves the step detached:
                ' Executor is not set and the step is added to no list.
                If TypeOf Me._executor Is Sequence Then
                    .Executor = _executor
                    _executor.Executees.Add(sst)
                End If

                ' Cleared after all children are loaded so the freshly read step does not count as
                ' changed.
                .IsDirty = False
            End With
            Return sst
        End Function

    End Class

    ''' <summary>
    ''' Adds the watched state and the watched goable to the fields the base trigger mapper handles.
    ''' </summary>
    Public Class StateTriggerDataMapper
        Inherits BaseTriggerDataMapper

        Public Overrides Sub Save(writer As XmlWriter, item As Object)
            Dim trigger = CType(item, StateTrigger)
            With trigger
                writer.WriteStartElement("watchState")
                ' The enum is stored as its integer, so renumbering StateTriggerStates would
                ' change the meaning of saved files; for example, a value of 2 is written as 2 and
                ' Create casts 2 back to the same member.
                writer.WriteValue(CInt(.WatchState))
                writer.WriteEndElement()
                writer.WriteStartElement("watchGoable")
                ' Only the watched goable's Guid is stored; a trigger with no WatchGoable throws
                ' NullReferenceException here.
                writer.WriteValue(.WatchGoable.Guid.ToString)
                writer.WriteEndElement()
                ' Trigger-specific elements precede the base ones, with State passed as the type
                ' name to the base writer.
                Me.SaveBaseTriggerStuff(writer, trigger, "State")
            End With
        End Sub

        Public Overrides Function Load(e As XElement, executor As IGoable) As BaseTrigger
            ' Same order as the step mapper: the executor is stored in the base field before
            ' Create reads it.
            Me._executor = executor
            Return CType(Create(e), StateTrigger)
        End Function

        Public Overrides Function Create(e As XElement, Optional owner As Object = Nothing) As Object
            ' CType throws InvalidCastException unless the base loader returned a StateTrigger.
            Dim st = CType(Me.LoadBaseTriggerStuff(e), StateTrigger)
            st.WatchState = CType(CInt(e.Elements("watchState").Value), StateTrigger.StateTriggerStates)
            ' Only the Guid is restored into WatchGoableGuid; this mapper never looks up the
            ' goable object itself.
            XMLHelper.ParseGUID(st.WatchGoableGuid, e.Elements("watchGoable").Value)
            st.IsDirty = False
            Return st
        End Function

        ''' <summary>
        ''' Both factories build the trigger with the Guid held in the base field and differ only in
        ''' execution strategy, each strategy being created with Nothing.
        ''' </summary>
        Protected Overrides Function CreateChainedTrigger() As BaseTrigger
            Return New StateTrigger(Me._guid, New ChainedExecutionStrategy(Nothing))
        End Function

        Protected Overrides Function CreateIndependentTrigger() As BaseTrigger
            Return New StateTrigger(Me._guid, New IndependentExecutionStrategy(Nothing))
        End Function
    End Class

End Namespace
