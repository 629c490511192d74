' A Preset is a cue that wraps one existing sequence and runs it through its own
' PlaybackGoTrigger. That trigger targets the same playback as the trigger that already executes
' the sequence. The preset listens to the sequence's property changes. When the sequence's
' executor moves to another playback, the trigger is rebuilt, and total-time and time-remaining
' changes are passed on under the preset's own name. In the constructor the handler is attached
' before the trigger is built, and it is detached again if the build throws.
Imports Zenletix.SpikemarkCore.Triggers
Imports Zenletix.SpikemarkCore.GoableCollections
Partial Public Class Preset
    Inherits Cue

    ''' <summary>
    ''' Set once in the constructor and never replaced; it supplies TotalTime and decides which
    ''' playback the preset trigger targets.
    ''' </summary>
    Private _presetSequence As Sequence

    Public ReadOnly Property PresetSequence As Sequence
        Get
            Return _presetSequence
        End Get
    End Property

    Public Overrides ReadOnly Property Name As String
        Get
            Return $"Preset #{ Description }"
        End Get
    End Property

    Public ReadOnly Property PresetTrigger As PlaybackGoTrigger
        Get
            ' Nothing when the preset holds no PlaybackGoTrigger, for example after ClearPreset.
            Return Executees.OfType(Of PlaybackGoTrigger)().FirstOrDefault()
        End Get
    End Property

    Public Sub New(presetSequence As Sequence)
        ' Each preset made this way gets a fresh random Guid.
        Me.New(Guid.NewGuid, presetSequence)
    End Sub

    Public Sub New(guid As Guid, presetSequence As Sequence)
        MyBase.New(0.0R, guid)

        If presetSequence Is Nothing Then
            Throw New ArgumentException("Sequence is required to create a preset.")
        End If

        _presetSequence = presetSequence
        ' The handler is attached before the first build, so the sequence already references this
        ' preset if that build fails.
        AddHandler _presetSequence.PropertyChanged, AddressOf OnSequencePropertyChanged

        Try
            UpdatePlaybackGoTriggerFromSequence()
        Catch
            ' Detaching before rethrowing means a rejected sequence, such as one whose executor is
            ' not a PlaybackGoTrigger, keeps no handler pointing at the preset that failed.
            RemoveHandler _presetSequence.PropertyChanged, AddressOf OnSequencePropertyChanged
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Always follows the wrapped sequence, and values assigned to the setter are discarded.
    ''' </summary>
    Public Overrides Property TotalTime As Double
        Get
            Return _presetSequence.TotalTime
        End Get
        Set
            'ignored
        End Set
    End Property

    ''' <summary>
    ''' Clears every trigger and then adds exactly one new trigger on the sequence trigger's
    ''' playback, carrying the sequence. Calling it repeatedly therefore never accumulates triggers.
    ''' </summary>
    Public Sub UpdatePlaybackGoTriggerFromSequence()
        If _presetSequence Is Nothing Then
            Throw New InvalidOperationException("Sequence is required to create a preset.")
        End If
        Dim sequenceTrigger = TryCast(_presetSequence.Executor, PlaybackGoTrigger)
        If _presetSequence.Executor Is Nothing Or sequenceTrigger Is Nothing Then
            Throw New ArgumentException("Sequence must have an existing PlaybackGoTrigger as an executor to create a Preset")
        End If

        'remove any existing triggers
        ClearPreset()

        Dim playback As Playback = sequenceTrigger.Playback
        Dim presetTrigger = AddNewPlaybackGoTrigger(playback)
        presetTrigger.DisplayName = "Run Preset"
        presetTrigger.AddSequenceAnonymously(_presetSequence)
    End Sub

    Public Sub ClearPreset()
        ' The playback numbers are copied with ToList because RemovePlayback changes Executees
        ' during the loop. DirectCast requires every executee to be a PlaybackGoTrigger.
        For Each thisPlaybackNumber In Executees.Select(Function(e) DirectCast(e, PlaybackGoTrigger).Playback.Number).ToList()
            Dim playbackGoTrigger = RemovePlayback(thisPlaybackNumber)
            If playbackGoTrigger IsNot Nothing Then
                playbackGoTrigger.RemoveFromExecutees()
            End If
        Next
    End Sub

    Private Sub UpdatePresetFromSequence()
        Dim presetSequenceTrigger = TryCast(_presetSequence.Executor, PlaybackGoTrigger)
        If presetSequenceTrigger Is Nothing Then
            Throw New InvalidOperationException("Sequence must have a PlaybackGoTrigger as an executor to belong to a Preset")
        End If

        ' The playbacks are compared by reference. When the sequence still runs on the preset's
        ' playback, the trigger is kept as it is and is not torn down and rebuilt.
        If presetSequenceTrigger.Playback Is Me.PresetTrigger.Playback Then
            Return
        End If
        UpdatePlaybackGoTriggerFromSequence()
    End Sub

    Private Sub OnSequencePropertyChanged(sender As Object, e As System.ComponentModel.PropertyChangedEventArgs)
        ' Only these three property names are acted on, and changes to any other sequence property
        ' are ignored.
        If e.PropertyName = "Executor" Then
            UpdatePresetFromSequence()
        End If
        If e.PropertyName = "TotalTime" Then
            NotifyPropertyChanged("TotalTime")
        End If
        If e.PropertyName = "TimeRemaining" Then
            NotifyPropertyChanged("TimeRemaining")
        End If
    End Sub
End Class
