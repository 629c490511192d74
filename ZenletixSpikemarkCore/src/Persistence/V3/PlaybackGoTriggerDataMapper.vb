' Saves and restores a trigger that fires on a playback's Go, including its nested AND and OR
' triggers. Save writes the playback number, a fixed type tag, the strategy name and the Guid. It
' writes the whole executee sequence only for the Independent strategy. Load stores the executor
' and calls Create, which looks up the playback by number, reads the Guid, builds a chained or
' independent trigger, attaches it to the executor and then loads the composite triggers beneath
' it. The two factories read the playback and Guid fields, so Create fills those before calling
' them.
Imports Zenletix.SpikemarkCore.Triggers
Imports System.Xml.Linq
Imports System.Xml

Namespace Persistence.V3
Public Class PlaybackGoTriggerDataMapper
    Inherits BaseTriggerDataMapper

    Private _playback As Playback
    Private _sequenceDataMapper As ISequenceDataMapper

    ''' <summary>
    ''' Returns the injected mapper when one is set; otherwise every read builds a fresh
    ''' SequenceDataMapper for the current Show, so nothing is cached.
    ''' </summary>
    Public Property SequenceDataMapper() As ISequenceDataMapper
        Get
            If Not _sequenceDataMapper Is Nothing Then Return _sequenceDataMapper
            Return New SequenceDataMapper With {.Show = Show}
        End Get
        Set(value As ISequenceDataMapper)
            _sequenceDataMapper = value
        End Set
    End Property
	
    Public Overrides Sub Save(writer As XmlWriter, item As Object)
        Dim trigger = DirectCast(item, PlaybackGoTrigger)

        writer.WriteStartElement("playbackNumber")
        writer.WriteValue(trigger.Playback.Number)
		writer.WriteEndElement()

		writer.WriteStartElement("triggerType")
		' This tag is what the composite-trigger loaders switch on to route a nested element back
		' to this kind of mapper.
		writer.WriteValue("PlaybackGo")
		writer.WriteEndElement()

		writer.WriteStartElement("strategy")
		writer.WriteValue(trigger.StrategyType)
		writer.WriteEndElement()

		writer.WriteStartElement("guid")
		writer.WriteValue(trigger.Guid.ToString)
		writer.WriteEndElement()

		' Chained triggers write no sequence element; Create reads one for every strategy other
		' than Chained.
		If trigger.StrategyType = "Independent" Then
			writer.WriteStartElement("sequence")
            SequenceDataMapper.Save(writer, trigger.Executee)
			writer.WriteEndElement()
		End If


        SaveCompositeTriggers(writer, trigger)

		trigger.IsDirty = False
	End Sub

    Public Overrides Function Load(e As XElement, executor As IGoable) As BaseTrigger
        ' Kept for Create, which adds the new trigger to this executor's Executees.
        _executor = executor
        Return Create(e)
    End Function

    Public Overrides Function Create(e As XElement, Optional owner As Object = Nothing) As Object
        Dim playbackNumber As Integer
        ParseInteger(playbackNumber, e.Elements("playbackNumber").Value)

        _playback = Show.PlaybackManager.GetPlaybackByNumber(playbackNumber)

        Dim streategyType As String = e.Elements("strategy").Value

        'read guids
        ParseGUID(_guid, e.Elements("guid").Value)

        Dim trigger As PlaybackGoTrigger
        'create trigger
        If streategyType = "Chained" Then
            trigger = CreateChainedTrigger()
        Else
            trigger = CreateIndependentTrigger()
            trigger.Executee = SequenceDataMapper.Load(e.Elements("sequence").First, trigger)
        End If

        trigger.Executor = _executor
        _executor.Executees.Add(trigger)

        ' Composite triggers are loaded after the executee is assigned above, because State AND
        ' triggers copy the parent's Executee.
        LoadCompositeTriggers(e, trigger)

        trigger.IsDirty = False
        Return trigger
    End Function

    Protected Overrides Function CreateChainedTrigger() As BaseTrigger
        Return New PlaybackGoTrigger(_guid, _playback, New ChainedExecutionStrategy)
    End Function

    Protected Overrides Function CreateIndependentTrigger() As BaseTrigger
        Return New PlaybackGoTrigger(_guid, _playback, New IndependentExecutionStrategy)
    End Function


    Protected Overrides Sub LoadCompositeTriggers(e As XElement, trigger As BaseTrigger)
        'and triggers
        Dim andTriggers = e.Elements("andTriggers").Elements("andTrigger")

        For Each XE In andTriggers
            Dim curAndTrigger As BaseTrigger
            Select Case XE.Elements("triggerType").Value
                Case "Delay"
                    curAndTrigger = DelayTriggerDataMapper.Load(XE, trigger)
                    trigger.AndTriggers.Add(curAndTrigger)
                Case "State"
                    curAndTrigger = StateTriggerDataMapper.Load(XE, trigger)
                    ' Only State triggers in the AND list receive the parent's executee.
                    curAndTrigger.Executee = trigger.Executee
                    trigger.AndTriggers.Add(curAndTrigger)
                Case "Position"
                    curAndTrigger = PositionTriggerDataMapper.Load(XE, trigger)
                    trigger.AndTriggers.Add(curAndTrigger)
                Case "FxInput"
                    curAndTrigger = FxInputTriggerDataMapper.Load(XE, trigger)
                    trigger.AndTriggers.Add(curAndTrigger)
                Case "PlaybackGo"
                    ' A nested PlaybackGo trigger is loaded through the same kind of mapper, so
                    ' nested trees of any depth are read recursively.
                    curAndTrigger = PlaybackGoTriggerDataMapper.Load(XE, trigger)
                    trigger.AndTriggers.Add(curAndTrigger)
            End Select
        Next

        'or triggers
        Dim orTriggers = e.Elements("orTriggers").Elements("orTrigger")

        For Each XE In orTriggers
            Dim curOrTrigger As BaseTrigger
            Select Case XE.Elements("triggerType").Value
                Case "Delay"
                    curOrTrigger = DelayTriggerDataMapper.Load(XE, trigger)
                    trigger.OrTriggers.Add(curOrTrigger)
                Case "State"
                    curOrTrigger = StateTriggerDataMapper.Load(XE, trigger)
                    trigger.OrTriggers.Add(curOrTrigger)
                Case "Position"
                    curOrTrigger = PositionTriggerDataMapper.Load(XE, trigger)
                    trigger.OrTriggers.Add(curOrTrigger)
                Case "FxInput"
                    curOrTrigger = FxInputTriggerDataMapper.Load(XE, trigger)
                    trigger.OrTriggers.Add(curOrTrigger)
                Case "PlaybackGo"
                    curOrTrigger = PlaybackGoTriggerDataMapper.Load(XE, trigger)
                    trigger.OrTriggers.Add(curOrTrigger)
            End Select
        Next
    End Sub

End Class
End Namespace
