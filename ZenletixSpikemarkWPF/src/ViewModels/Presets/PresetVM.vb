' Wraps a Preset for display, passing its description, notes and color straight through and
' turning the preset's change notifications into notifications under the names this view model
' exposes. The constructors build load, unload and delete commands around the playback manager and
' preset collection, and the longer one adds a 3D visualizer. When the preset's tree updates, the
' visualizer is rebuilt if present and SequenceParagraphDescription is re-announced; that property
' walks from the first sequence step, writing one tab-indented line per child and following each
' trigger into the step it fires. GetEditorVM opens a PresetEditorVM over this instance.
Option Strict On
Imports System.ComponentModel
Imports System.Text
Imports System.Windows.Input
Imports System.Windows.Media
Imports Ab3d.DirectX.Controls
Imports Zenletix.SpikemarkCore
Imports Zenletix.SpikemarkCore.GoableCollections
Imports Zenletix.SpikemarkCore.Movements
Imports Zenletix.SpikemarkCore.SpikemarkActions
Imports Zenletix.SpikemarkCore.Spikes
Imports Zenletix.SpikemarkCore.Triggers
Imports Zenletix.SpikemarkWPF.Commands.PresetCommands
Imports Zenletix.SpikemarkWPF.Models

Namespace ViewModels.Presets
Public Class PresetVM
    Inherits BaseGoableVM

    Private ReadOnly _presets As PresetCollection

    Private ReadOnly _playbackManager As IPlaybackManager
    Private _backingPreset As Preset
    ''' <summary>
    ''' Nothing unless the viewport constructor ran; HandleTreeIsUpdating checks for that before
    ''' rebuilding.
    ''' </summary>
    Private _visualizer As GoableVisualizerVM

    Public Sub New(preset As Preset, presets As PresetCollection, pbManager As IPlaybackManager)
        MyBase.New(preset)
        _presets = presets
        _backingPreset = preset
        _playbackManager = pbManager
        _DeletePresetCmd = New DeletePresetCommand(_presets)

        _LoadPresetCmd = New LoadPresetCommand(_playbackManager)
        _UnloadPresetCmd = New UnloadPresetCommand(_playbackManager)

        ' Changes on the preset reach bindings through these subscriptions:
        ' OnPresetPropertyChanged renames property notifications and HandleTreeIsUpdating
        ' refreshes the visualizer and paragraph text.
        AddHandler _backingPreset.PropertyChanged, AddressOf OnPresetPropertyChanged
        AddHandler _backingPreset.TreeIsUpdating, AddressOf HandleTreeIsUpdating
    End Sub

    Public Sub New(preset As Preset, presets As PresetCollection, viewport As DXViewportView, stageProvider As IStageProvider, pbManager As IPlaybackManager, filterableStagehands As FilterableStagehands)
        Me.New(preset, presets, pbManager)
        ' Runs after the shorter constructor has wired commands and handlers, so this form differs
        ' only by having a visualizer.
        _visualizer = New GoableVisualizerVM(preset, viewport, stageProvider, filterableStagehands)
    End Sub

    Public ReadOnly Property BackingPreset As Preset
        Get
            Return _backingPreset
        End Get
    End Property

    ''' <summary>
    ''' Setters write to the preset directly; the bound UI refreshes when the preset's Description
    ''' change is relayed as PresetName.
    ''' </summary>
    Public Property PresetName As String
        Get
            Return _backingPreset.Description
        End Get
        Set
            _backingPreset.Description = Value
        End Set
    End Property

    Public Property Notes As String
        Get
            Return _backingPreset.Notes
        End Get
        Set
            _backingPreset.Notes = Value
        End Set
    End Property

    Public ReadOnly Property NotesVisibility As Windows.Visibility
        Get
            ' Collapsed for both Nothing and empty notes; re-read when a Notes change arrives from
            ' the preset.
            If String.IsNullOrEmpty(Notes) Then Return Windows.Visibility.Collapsed
            Return Windows.Visibility.Visible
        End Get
    End Property

    Public Property Color As SolidColorBrush
        Get
            ' A new brush is parsed from the stored string on each read, so the string must be one
            ' WPF's ColorConverter accepts.
            Return New SolidColorBrush(CType(ColorConverter.ConvertFromString(_backingPreset.Color), Windows.Media.Color))
        End Get
        Set
            ' The brush's ToString yields #AARRGGBB text, and the write is skipped when that text
            ' already equals the stored string; for example a stored #FFFF0000 and an opaque red
            ' brush compare equal, so nothing is written.
            If Not Value.ToString.Equals(_backingPreset.Color) Then _backingPreset.Color = Value.ToString
        End Set
    End Property

    Public ReadOnly Property SequenceParagraphDescription As String
        Get

            Dim paragraphBuilder As New StringBuilder()
            ' Passing Nothing and taking element 0 gives the first step, or Nothing when there is
            ' none, leaving the text empty. Later steps appear only when a trigger reaches them.
            Dim firstStep = _backingPreset.GetOrderedListOfGoables(Of SequenceStep)(Nothing).ElementAtOrDefault(0)
            If firstStep IsNot Nothing Then CreateSequenceStepParagraph(firstStep, paragraphBuilder)
            Return paragraphBuilder.ToString()

        End Get
    End Property

    Public ReadOnly Property Visualizer As GoableVisualizerVM
        Get
            Return _visualizer
        End Get
    End Property
    Public ReadOnly Property PresetStageControl As StageModelControlActual
        Get
            Return _visualizer.StageControl
        End Get
    End Property


    Public ReadOnly Property LoadPresetCmd As ICommand

    Public ReadOnly Property UnloadPresetCmd As ICommand

    Public ReadOnly Property DeletePresetCmd As ICommand

    ''' <summary>
    ''' Created once per instance at initialization, while the other commands are built in the
    ''' constructor around the collection or playback manager.
    ''' </summary>
    Public ReadOnly Property EditPresetCmd As ICommand = New EditPresetCommand

    Public Overrides Function GetEditorVM() As BaseGoableEditorVM
        Return New PresetEditorVM(Me)
    End Function

#Region "Text Description Creation"

    ''' <summary>
    ''' Writes a "Step N:" header, one line per recognised child, then a blank line. Triggers
    ''' recurse into their target step inside the loop, so that paragraph appears before the current
    ''' step's remaining children. Example: step 1 holding a delay trigger with DelayMs 2500 to step
    ''' 2, then a motor move, writes the header, the "Delays for 2.5 seconds and then triggers step
    ''' 2" line, all of step 2, and only then the motor line.
    ''' </summary>
    Private Sub CreateSequenceStepParagraph(stp As SequenceStep, builder As StringBuilder)


        builder.Append($"Step {stp.StepNumber}: {vbNewLine}")

        ' The TryCast tests run in a fixed order and the first match wins, so a type deriving from
        ' an earlier-tested type is rendered by the earlier branch; a child matching none of them
        ' writes nothing.
        For Each move In stp.Children
            Dim groupMove = TryCast(move, GroupMovement)
            If (groupMove IsNot Nothing) Then
                CreateGroupMovementParagraph(groupMove, builder)
                Continue For
            End If

            Dim motorMove = TryCast(move, MotorMovement)
            If (motorMove IsNot Nothing) Then
                CreateMotorMovementParagraph(motorMove, builder)
                Continue For
            End If

            Dim FxMove = TryCast(move, FxMovement)
            If (FxMove IsNot Nothing) Then
                CreateFxMovementParagraph(FxMove, builder)
                Continue For
            End If

            Dim ModbusMove = TryCast(move, ModbusWriteCoilMovement)
            If (ModbusMove IsNot Nothing) Then
                CreateModbusWriteCoilMovementParagraph(ModbusMove, builder)
                Continue For
            End If

            Dim MsngrMove = TryCast(move, MessengerMovement)
            If (MsngrMove IsNot Nothing) Then
                CreateMessengerMovementParagraph(MsngrMove, builder)
                Continue For
            End If

            Dim OSCMove = TryCast(move, OSCMessengerMovement)
            If (OSCMove IsNot Nothing) Then
                CreateOSCMessageMovementParagraph(OSCMove, builder)
                Continue For
            End If

            Dim methodAction = TryCast(move, MotorMethodAction)
            If (methodAction IsNot Nothing) Then
                CreateMotorMethodActionParagraph(methodAction, builder)
                Continue For
            End If

            Dim motorAction = TryCast(move, MotorUpdateAction)
            If (motorAction IsNot Nothing) Then
                CreateMotorPropertyActionParagraph(motorAction, builder)
                Continue For
            End If

            Dim playbackPropertyAction = TryCast(move, PlaybackUpdateAction)
            If (playbackPropertyAction IsNot Nothing) Then
                CreatePlaybackPropertyActionParagraph(playbackPropertyAction, builder)
                Continue For
            End If

            Dim stateTrig = TryCast(move, StateTrigger)
            If (stateTrig IsNot Nothing) Then
                CreateStateTriggerParagraph(stateTrig, builder)
                Continue For
            End If

            Dim delayTrig = TryCast(move, DelayTrigger)
            If (delayTrig IsNot Nothing) Then
                CreateDelayTriggerParagraph(delayTrig, builder)
                Continue For
            End If

            Dim posTrig = TryCast(move, PositionTrigger)
            If (posTrig IsNot Nothing) Then
                CreatePositionTriggerParagraph(posTrig, builder)
                Continue For
            End If

            Dim randTrig = TryCast(move, FxInputTrigger)
            If (randTrig IsNot Nothing) Then
                CreateFxInputTriggerParagraph(randTrig, builder)
                Continue For
            End If
        Next

        builder.Append($"{vbNewLine}")

    End Sub

    Private Sub CreateMotorMovementParagraph(move As MotorMovement, builder As StringBuilder)

        ' The text view model supplies the verb and direction words; motor name and unit symbol
        ' come from the movement itself.
        Dim moveVM As New Movements.MotorMovementTextVM(move)

        builder.Append($"{vbTab}")
        builder.Append($"{move.Motor.Name} {moveVM.Verb} {moveVM.Direction} to ")
        ' A named position prints its name with value and symbol in parentheses, e.g. a position
        ' Top with value 12 gives "Top (12" plus the symbol and ")"; an unnamed one prints just
        ' value and symbol. A Nothing name compares equal to "" in VB, so it counts as unnamed.
        If move.Position.Name <> "" Then
            builder.Append($"{move.Position.Name} ({move.Position.Value}{move.Motor.Position.Symbol})")
        Else
            builder.Append($"{move.Position.Value}{move.Motor.Position.Symbol}")
        End If
        builder.Append($"{vbNewLine}")
    End Sub

    Private Sub CreateGroupMovementParagraph(move As GroupMovement, builder As StringBuilder)
        ' The loop variable's type converts each child to MotorMovement, so a group's children
        ' must be motor movements; each becomes its own line with no group header.
        For Each motorMove As MotorMovement In move.Children
            Me.CreateMotorMovementParagraph(motorMove, builder)
        Next
    End Sub

    Private Sub CreateFxMovementParagraph(move As FxMovement, builder As StringBuilder)
        Dim position = CType(move.Position, FxSpike)
        builder.Append($"{vbTab}")
        builder.Append($"{move.Fx.Name} sets ")
        ' Outputs in the Unknown state are left out; with all four Unknown the line holds only the
        ' fx name and "sets".
        If position.Output1 <> Stagehand.SwitchState.Unknown Then
            builder.Append($"output 1 {position.Output1} ")
        End If
        If position.Output2 <> Stagehand.SwitchState.Unknown Then
            builder.Append($"output 2 {position.Output2} ")
        End If
        If position.Output3 <> Stagehand.SwitchState.Unknown Then
            builder.Append($"output 3 {position.Output3} ")
        End If
        If position.Output4 <> Stagehand.SwitchState.Unknown Then
            builder.Append($"output 4 {position.Output4} ")
        End If
        builder.Append($"{vbNewLine}")
    End Sub

    Private Sub CreateModbusWriteCoilMovementParagraph(move As ModbusWriteCoilMovement, builder As StringBuilder)
        builder.Append($"{vbTab}")
        ' The spike's Output value is printed with "s" appended, followed by the coil.
        builder.Append($"{move.Stagehand.Name} {DirectCast(move.Position, ModbusWriteCoilSpike).Output}s coil {DirectCast(move.Position, ModbusWriteCoilSpike).Coil}")
        builder.Append($"{vbNewLine}")
    End Sub

    Private Sub CreateMessengerMovementParagraph(move As MessengerMovement, builder As StringBuilder)
        builder.Append($"{vbTab}")
        builder.Append($"{move.Stagehand.Name} sends {CType(move.Position, MessengerSpike).Message} ")
        builder.Append($"{vbNewLine}")
    End Sub

    Private Sub CreateOSCMessageMovementParagraph(move As OSCMessengerMovement, builder As StringBuilder)
        builder.Append($"{vbTab}")
        builder.Append($"{move.Stagehand.Name} sends {CType(move.Position, OSCMessageSpike).MessageString} ")
        builder.Append($"{vbNewLine}")
    End Sub

    Private Sub CreateMotorMethodActionParagraph(action As MotorMethodAction, builder As StringBuilder)
        builder.Append($"{vbTab}")
        builder.Append($"Execute {action.SetActionableName} on {action.TargetMotor}")
        builder.Append($"{vbNewLine}")
    End Sub

    Private Sub CreateMotorPropertyActionParagraph(action As MotorUpdateAction, builder As StringBuilder)
        builder.Append($"{vbTab}")
        builder.Append($"Set {action.TargetMotor}'s {action.SetActionableName} to {action.SetPropertyValue} ")
        builder.Append($"{vbNewLine}")
    End Sub


    Private Sub CreatePlaybackPropertyActionParagraph(action As PlaybackUpdateAction, builder As StringBuilder)
        builder.Append($"{vbTab}")
        builder.Append($"Set {action.TargetPlayback}'s {action.SetActionableName} to {action.SetPropertyValue} ")
        builder.Append($"{vbNewLine}")
    End Sub

    Private Sub CreateStateTriggerParagraph(trigger As StateTrigger, builder As StringBuilder)
        builder.Append($"{vbTab}")
        ' The watched state is printed with "s" appended; Executee must be a SequenceStep for the
        ' DirectCast, and its paragraph follows immediately.
        builder.Append($"{trigger.WatchState}s and then triggers step {DirectCast(trigger.Executee, SequenceStep).StepNumber} ")
        builder.Append($"{vbNewLine}")
        Me.CreateSequenceStepParagraph(DirectCast(trigger.Executee, SequenceStep), builder)
    End Sub

    Private Sub CreateDelayTriggerParagraph(trigger As DelayTrigger, builder As StringBuilder)
        builder.Append($"{vbTab}")
        ' The / operator is floating-point division, so DelayMs 2500 prints as 2.5 and 500 as 0.5.
        builder.Append($"Delays for {trigger.DelayMs / 1000} seconds and then triggers step {DirectCast(trigger.Executee, SequenceStep).StepNumber} ")
        builder.Append($"{vbNewLine}")
        Me.CreateSequenceStepParagraph(DirectCast(trigger.Executee, SequenceStep), builder)
    End Sub

    Private Sub CreatePositionTriggerParagraph(trigger As PositionTrigger, builder As StringBuilder)
        builder.Append($"{vbTab}")
        builder.Append($"Waits for {trigger.Motor.Name} to reach {trigger.WatchPosition} and then triggers step {DirectCast(trigger.Executee, SequenceStep).StepNumber} ")
        builder.Append($"{vbNewLine}")
        Me.CreateSequenceStepParagraph(DirectCast(trigger.Executee, SequenceStep), builder)
    End Sub

    Private Sub CreateFxInputTriggerParagraph(trigger As FxInputTrigger, builder As StringBuilder)
        builder.Append($"{vbTab}")
        builder.Append($"Waits for {trigger.Fx.Name} input {trigger.WatchInput} and then triggers step {DirectCast(trigger.Executee, SequenceStep).StepNumber} ")
        builder.Append($"{vbNewLine}")
        Me.CreateSequenceStepParagraph(DirectCast(trigger.Executee, SequenceStep), builder)
    End Sub

#End Region

    Public Function IsMyPreset(preset As Preset) As Boolean
        ' Compares by reference, so a different Preset with equal contents does not match.
        Return _backingPreset Is preset
    End Function

    ''' <summary>
    ''' The visualizer, if any, is rebuilt first; bindings then re-read the paragraph text, which is
    ''' rebuilt from scratch on each read.
    ''' </summary>
    Private Sub HandleTreeIsUpdating(sender As IGoable)
        If Me._visualizer IsNot Nothing Then
            Me._visualizer.RebuildVisualizer()
        End If
        NotifyPropertyChanged("SequenceParagraphDescription")
    End Sub

    ''' <summary>
    ''' Maps preset property names to this view model's names: Notes also refreshes NotesVisibility,
    ''' Description becomes PresetName, and TotalTime and TimeRemaining also announce their Label
    ''' forms; other names are ignored.
    ''' </summary>
    Private Sub OnPresetPropertyChanged(sender As Object, e As PropertyChangedEventArgs)
        If (e.PropertyName = "Notes") Then
            NotifyPropertyChanged("Notes")
        End If

        If (e.PropertyName = "Notes") Then
            NotifyPropertyChanged("NotesVisibility")
        End If

        If (e.PropertyName = "Description") Then
            NotifyPropertyChanged("PresetName")
        End If

        If (e.PropertyName = "Color") Then
            NotifyPropertyChanged("Color")
        End If

        If (e.PropertyName = "TotalTime") Then
            NotifyPropertyChanged("TotalTime")
        End If

        If (e.PropertyName = "TotalTime") Then
            NotifyPropertyChanged("TotalTimeLabel")
        End If

        If (e.PropertyName = "TimeRemaining") Then
            NotifyPropertyChanged("TimeRemaining")
        End If

        If (e.PropertyName = "TimeRemaining") Then
            NotifyPropertyChanged("TimeRemainingLabel")
        End If
    End Sub
End Class
End Namespace
