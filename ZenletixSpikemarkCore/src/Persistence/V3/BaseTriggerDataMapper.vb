' Base for the mappers that write a trigger's fields as XML child elements and rebuild a trigger
' from them. A subclass's Save writes its own elements and then calls SaveBaseTriggerStuff. That
' method adds the type tag, strategy, identifier and, for independent triggers, the step. Through
' SaveCompositeTriggers it then passes each And and Or trigger to the mapper for its exact type,
' so nesting recurses to any depth. On load, a subclass's Load stores the executor in _executor
' and calls Create, which starts with LoadBaseTriggerStuff: it parses the identifier into _guid,
' has the subclass build a chained or independent trigger, registers it with the executor and
' loads the nested triggers with the new trigger as their executor.
#Region "Imports"

Imports System.Xml
Imports Zenletix.SpikemarkCore.Movements
Imports Zenletix.SpikemarkCore.Triggers

#End Region ' Imports

Namespace Persistence.V3


    ''' <summary>
    ''' Load state lives in the instance fields _executor and _guid, which each subclass Load
    ''' overwrites, so one Load on an instance must finish before the same instance starts another.
    ''' </summary>
    Public MustInherit Class BaseTriggerDataMapper
        Implements ITriggerDataMapper

#Region "Property Variables"

        ''' <summary>
        ''' Copied into every sub-mapper the getters build, so nested mappers resolve references
        ''' against the same Show.
        ''' </summary>
        Private _Show As Show
        ''' <summary>
        ''' These fields hold only mappers assigned through the setters; while one is Nothing, its
        ''' getter builds a new mapper on every access and never stores it, so each call gets a
        ''' separate instance with the Show current at that moment.
        ''' </summary>
        Private _sequenceStepDataMapper As ISequenceStepDataMapper
        Private _delayTriggerDataMapper As ITriggerDataMapper
        Private _stateTriggerDataMapper As ITriggerDataMapper
        Private _positionTriggerDataMapper As ITriggerDataMapper
        Private _fxInputTriggerDataMapper As ITriggerDataMapper
        Private _playbackGoTriggerDataMapper As ITriggerDataMapper

#End Region ' Property Variables

#Region "ITriggerDataMapper Method Declarations"

        ''' <summary>
        ''' Implementations write their own elements and then call SaveBaseTriggerStuff; no
        ''' enclosing element is written, so the caller opens and closes the element that wraps the
        ''' trigger, as SaveCompositeTriggers does with andTrigger and orTrigger.
        ''' </summary>
        Public MustOverride Sub Save(ByVal writer As System.Xml.XmlWriter, ByVal item As Object) Implements IDataMapper.Save

        ''' <summary>
        ''' Implementations set _executor before calling Create, because LoadBaseTriggerStuff
        ''' registers the new trigger with it.
        ''' </summary>
        Public MustOverride Function Load(ByVal e As System.Xml.Linq.XElement, ByVal executor As IGoable) As BaseTrigger Implements ITriggerDataMapper.Load

        ''' <summary>
        ''' Implementations start from LoadBaseTriggerStuff and cast its result to their own trigger
        ''' type, which holds because their CreateChainedTrigger and CreateIndependentTrigger return
        ''' that type.
        ''' </summary>
        Public MustOverride Function Create(ByVal e As System.Xml.Linq.XElement, Optional owner As Object = Nothing) As Object Implements IDataMapper.Create

#End Region

#Region "Base Method Declarations"

        ''' <summary>
        ''' Called from LoadBaseTriggerStuff after _guid has been parsed, so implementations build
        ''' the trigger with _guid as its identifier.
        ''' </summary>
        Protected MustOverride Function CreateChainedTrigger() As BaseTrigger

        ''' <summary>
        ''' Called for every strategy value other than Chained; the caller then loads the step into
        ''' the trigger's Executee.
        ''' </summary>
        Protected MustOverride Function CreateIndependentTrigger() As BaseTrigger

#End Region ' Base Method Declarations

#Region "Property Procedures"

        Public Property Show As Show Implements ITriggerDataMapper.Show
            Get
                Return _Show
            End Get
            Set(ByVal Value As Show)
                _Show = Value
            End Set
        End Property

        ''' <summary>
        ''' Used by SaveBaseTriggerStuff and LoadBaseTriggerStuff for the step that independent
        ''' triggers carry.
        ''' </summary>
        Public Property SequenceStepDataMapper As ISequenceStepDataMapper Implements ITriggerDataMapper.SequenceStepDataMapper
            Get
                If _sequenceStepDataMapper IsNot Nothing Then
                    Return _sequenceStepDataMapper
                Else
                    Dim sqStepDataMapper As New SequenceStepDataMapper
                    sqStepDataMapper.Show = Me.Show
                    Return sqStepDataMapper
                End If
            End Get
            Set(ByVal Value As ISequenceStepDataMapper)
                _sequenceStepDataMapper = Value
            End Set
        End Property

        ''' <summary>
        ''' Sub-mapper for Delay triggers found in And and Or lists; the four trigger getters after
        ''' it follow the same pattern.
        ''' </summary>
        Public Property DelayTriggerDataMapper As ITriggerDataMapper
            Get
                If _delayTriggerDataMapper IsNot Nothing Then
                    Return _delayTriggerDataMapper
                Else
                    Dim dlyTDm As ITriggerDataMapper = New DelayTriggerDataMapper
                    dlyTDm.Show = Me.Show
                    Return dlyTDm
                End If
            End Get
            Set(ByVal Value As ITriggerDataMapper)
                _delayTriggerDataMapper = Value
            End Set
        End Property

        Public Property StateTriggerDataMapper As ITriggerDataMapper
            Get
                If _stateTriggerDataMapper IsNot Nothing Then
                    Return _stateTriggerDataMapper
                Else
                    Dim stTDm As ITriggerDataMapper = New StateTriggerDataMapper
                    stTDm.Show = Me.Show
                    Return stTDm
                End If
            End Get
            Set(ByVal Value As ITriggerDataMapper)
                _stateTriggerDataMapper = Value
            End Set
        End Property

        Public Property PositionTriggerDataMapper As ITriggerDataMapper
            Get
                If _positionTriggerDataMapper IsNot Nothing Then
                    Return _positionTriggerDataMapper
                Else
                    Dim posTDm As ITriggerDataMapper = New PositionTriggerDataMapper
                    posTDm.Show = Me.Show
                    Return posTDm
                End If
            End Get
            Set(ByVal Value As ITriggerDataMapper)
                _positionTriggerDataMapper = Value
            End Set
        End Property

        Public Property FxInputTriggerDataMapper As ITriggerDataMapper
            Get
                If _fxInputTriggerDataMapper IsNot Nothing Then
                    Return _fxInputTriggerDataMapper
                Else
                    Dim fxInTDm As ITriggerDataMapper = New FxInputTriggerDataMapper
                    fxInTDm.Show = Me.Show
                    Return fxInTDm
                End If
            End Get
            Set(ByVal Value As ITriggerDataMapper)
                _fxInputTriggerDataMapper = Value
            End Set
        End Property

        Public Property PlaybackGoTriggerDataMapper As ITriggerDataMapper
            Get
                If _playbackGoTriggerDataMapper IsNot Nothing Then
                    Return _playbackGoTriggerDataMapper
                Else
                    Dim pbGoTDm As ITriggerDataMapper = New PlaybackGoTriggerDataMapper
                    pbGoTDm.Show = Me.Show
                    Return pbGoTDm
                End If
            End Get
            Set(ByVal Value As ITriggerDataMapper)
                _playbackGoTriggerDataMapper = Value
            End Set
        End Property

#End Region ' Property Procedures

#Region "Methods"

        ''' <summary>
        ''' Appends triggerType, strategy, guid, an optional step, andTriggers and orTriggers after
        ''' whatever the subclass wrote. The loader finds each by name, and triggerType is what
        ''' LoadCompositeTriggers switches on when this trigger is read back as a nested one.
        ''' </summary>
        Protected Sub SaveBaseTriggerStuff(ByVal writer As System.Xml.XmlWriter, ByVal trigger As Triggers.BaseTrigger, ByVal triggerType As String)

            writer.WriteStartElement("triggerType")
            writer.WriteValue(triggerType)
            writer.WriteEndElement()

            writer.WriteStartElement("strategy")
            writer.WriteValue(trigger.StrategyType)
            writer.WriteEndElement()

            writer.WriteStartElement("guid")
            writer.WriteValue(trigger.Guid.ToString)
            writer.WriteEndElement()

            ' Write sequence step
            If trigger.StrategyType = "Independent" Then
                ' Only independent triggers carry their own step; chained ones write none, while
                ' the loader reads a step for every strategy except Chained.
                writer.WriteStartElement("step")
                ' The step saved is the trigger's Executee, inside the step element that
                ' LoadBaseTriggerStuff reads back with e.<step>.First.
                Me.SequenceStepDataMapper.Save(writer, trigger.Executee)
                writer.WriteEndElement()
            End If

            ' Write composite triggers
            SaveCompositeTriggers(writer, trigger)

            ' Dirty flag
            trigger.IsDirty = False

        End Sub

        ''' <summary>
        ''' Both wrapper elements are always written, empty when a list has no triggers. Select Case
        ''' compares exact runtime types, so a trigger of any other type, subclasses included,
        ''' matches no case and leaves an empty andTrigger or orTrigger element, which the loader
        ''' skips because it has no triggerType.
        ''' </summary>
        Protected Sub SaveCompositeTriggers(ByVal writer As System.Xml.XmlWriter, ByVal trigger As Triggers.BaseTrigger)

            ' Write And triggers
            writer.WriteStartElement("andTriggers")
            For Each andTrig As Triggers.BaseTrigger In trigger.AndTriggers
                writer.WriteStartElement("andTrigger")
                Select Case andTrig.GetType
                    Case GetType(Triggers.DelayTrigger)
                        ' Each nested Save ends in SaveBaseTriggerStuff, so the nested trigger's
                        ' own And and Or lists are written inside its element, recursing as deep
                        ' as the triggers nest.
                        Me.DelayTriggerDataMapper.Save(writer, andTrig)
                    Case GetType(Triggers.StateTrigger)
                        Me.StateTriggerDataMapper.Save(writer, andTrig)
                    Case GetType(Triggers.PositionTrigger)
                        Me.PositionTriggerDataMapper.Save(writer, andTrig)
                    Case GetType(Triggers.FxInputTrigger)
                        Me.FxInputTriggerDataMapper.Save(writer, andTrig)
                    Case GetType(Triggers.PlaybackGoTrigger)
                        Me.PlaybackGoTriggerDataMapper.Save(writer, andTrig)
                End Select
                writer.WriteEndElement()
            Next
            writer.WriteEndElement() ' and triggers 

            ' Write Or triggers
            writer.WriteStartElement("orTriggers")
            ' Same dispatch as the And loop; the two wrapper elements keep each trigger in its own
            ' list when loaded.
            For Each orTrig As Triggers.BaseTrigger In trigger.OrTriggers
                writer.WriteStartElement("orTrigger")
                Select Case orTrig.GetType
                    Case GetType(Triggers.DelayTrigger)
                        Me.DelayTriggerDataMapper.Save(writer, orTrig)
                    Case GetType(Triggers.StateTrigger)
                        Me.StateTriggerDataMapper.Save(writer, orTrig)
                    Case GetType(Triggers.PositionTrigger)
                        Me.PositionTriggerDataMapper.Save(writer, orTrig)
                    Case GetType(Triggers.FxInputTrigger)
                        Me.FxInputTriggerDataMapper.Save(writer, orTrig)
                    Case GetType(Triggers.PlaybackGoTrigger)
                        Me.PlaybackGoTriggerDataMapper.Save(writer, orTrig)
                End Select
                writer.WriteEndElement()
            Next
            writer.WriteEndElement() ' or triggers 

        End Sub

        ''' <summary>
        ''' Reads _executor, so the subclass Load must have set it; the trigger is returned as
        ''' Object for the subclass Create to cast.
        ''' </summary>
        Protected Function LoadBaseTriggerStuff(ByVal e As System.Xml.Linq.XElement) As Object

            Dim strategyName As String = e.<strategy>.Value
            ' _guid must be filled before the Create...Trigger call below, which builds the
            ' trigger with it.
            XMLHelper.ParseGUID(_guid, e.<guid>.Value)

            Dim trig As BaseTrigger
            ' Only the exact text Chained selects a chained trigger; any other value, including a
            ' missing strategy element, gives an independent trigger. Example: strategy
            ' Independent falls to Case Else and reads the step element.
            Select Case strategyName

                Case "Chained"
                    trig = CreateChainedTrigger()

                Case Else
                    trig = CreateIndependentTrigger()
                    ' First throws InvalidOperationException when there is no step element, so
                    ' each trigger element whose strategy is not Chained must contain one.
                    trig.Executee = Me.SequenceStepDataMapper.Load(e.<step>.First, trig)

            End Select

            ' Registers the trigger in both directions: it points to its executor and is appended
            ' to the executor's Executees. For a nested trigger the executor is its parent
            ' trigger.
            trig.Executor = _executor
            _executor.Executees.Add(trig)

            ' Load composite triggers
            LoadCompositeTriggers(e, trig)

            Return trig

        End Function

        ''' <summary>
        ''' Each nested trigger is loaded with the parent trigger as its executor, so it is also
        ''' added to the parent's Executees, and it shares the parent's Executee, except a
        ''' playback-go trigger, which keeps the sequence it was saved with. A triggerType that
        ''' matches no case is skipped without error.
        ''' </summary>
        Protected Overridable Sub LoadCompositeTriggers(ByVal e As System.Xml.Linq.XElement, ByVal trigger As Triggers.BaseTrigger)

            ' Load and triggers
            Dim andTrigs = e.<andTriggers>.Elements("andTrigger")
            For Each andTrig As XElement In andTrigs
                ' Switches on the triggerType element that SaveBaseTriggerStuff wrote inside each
                ' nested element, for example Delay from DelayTriggerDataMapper.Save.
                Select Case andTrig.<triggerType>.Value
                    Case "Delay"
                        Dim oDelayTrigger As Triggers.BaseTrigger = Me.DelayTriggerDataMapper.Load(andTrig, trigger)
                        ' Assigned after the nested Load, so it replaces any Executee that Load
                        ' took from the nested trigger's own step element.
                        oDelayTrigger.Executee = trigger.Executee
                        trigger.AndTriggers.Add(oDelayTrigger)
                    Case "State"
                        Dim oOnStateTrigger As Triggers.BaseTrigger = Me.StateTriggerDataMapper.Load(andTrig, trigger)
                        oOnStateTrigger.Executee = trigger.Executee
                        trigger.AndTriggers.Add(oOnStateTrigger)
                    Case "Position"
                        Dim oOnPositionTrigger As Triggers.BaseTrigger = Me.PositionTriggerDataMapper.Load(andTrig, trigger)
                        oOnPositionTrigger.Executee = trigger.Executee
                        trigger.AndTriggers.Add(oOnPositionTrigger)
                    Case "FxInput"
                        Dim oOnFxInputTrigger As Triggers.BaseTrigger = Me.FxInputTriggerDataMapper.Load(andTrig, trigger)
                        oOnFxInputTrigger.Executee = trigger.Executee
                        trigger.AndTriggers.Add(oOnFxInputTrigger)
                    Case "PlaybackGo"
                        Dim oOnPlaybackGoTrigger As Triggers.BaseTrigger = Me.PlaybackGoTriggerDataMapper.Load(andTrig, trigger)
                        trigger.AndTriggers.Add(oOnPlaybackGoTrigger)
                End Select
            Next andTrig

            ' Load or triggers
            Dim orTrigs = e.<orTriggers>.Elements("orTrigger")
            ' Same dispatch as the And loop, with the results added to OrTriggers.
            For Each orTrig As XElement In orTrigs
                Select Case orTrig.<triggerType>.Value
                    Case "Delay"
                        Dim oDelayTrigger As Triggers.BaseTrigger = Me.DelayTriggerDataMapper.Load(orTrig, trigger)
                        oDelayTrigger.Executee = trigger.Executee
                        trigger.OrTriggers.Add(oDelayTrigger)
                    Case "State"
                        Dim oOnStateTrigger As Triggers.BaseTrigger = Me.StateTriggerDataMapper.Load(orTrig, trigger)
                        oOnStateTrigger.Executee = trigger.Executee
                        trigger.OrTriggers.Add(oOnStateTrigger)
                    Case "Position"
                        Dim oOnPositionTrigger As Triggers.BaseTrigger = Me.PositionTriggerDataMapper.Load(orTrig, trigger)
                        oOnPositionTrigger.Executee = trigger.Executee
                        trigger.OrTriggers.Add(oOnPositionTrigger)
                    Case "FxInput"
                        Dim oOnFxInputTrigger As Triggers.BaseTrigger = Me.FxInputTriggerDataMapper.Load(orTrig, trigger)
                        oOnFxInputTrigger.Executee = trigger.Executee
                        trigger.OrTriggers.Add(oOnFxInputTrigger)
                    Case "PlaybackGo"
                        Dim oOnPlaybackGoTrigger As Triggers.BaseTrigger = Me.PlaybackGoTriggerDataMapper.Load(orTrig, trigger)
                        trigger.OrTriggers.Add(oOnPlaybackGoTrigger)
                End Select
            Next orTrig

        End Sub

#End Region ' Methods

#Region "Members"

        ''' <summary>
        ''' Set by each subclass Load before Create and read by LoadBaseTriggerStuff within the same
        ''' call.
        ''' </summary>
        Protected _executor As IGoable
        ''' <summary>
        ''' Filled by LoadBaseTriggerStuff and read by the subclass Create...Trigger overrides in
        ''' the same call.
        ''' </summary>
        Protected _guid As Guid

#End Region ' Members

    End Class

End Namespace
