' Converts a show XML document into the live Show singleton, using an older cue model as a middle
' step. Load empties the show and reads the stage size and run-only mode. It then adds the
' stagehands and maps cues and cue links into Show.Instance.OldCues and the show's
' ICueLinkProvider links. Linked old cues are then folded into new Cues: GetHeadCue finds the
' start of each chain, BuildSequenceTreeBreadthFirst turns every reached cue into a SequenceStep
' through BuildStepFromOldCue, and ConvertLinkToTrigger turns every link into a trigger, after
' which the old model is cleared. Presets, external controllers, showstoppers and settings are
' restored after that, using mappers the constructor wires and Load hands the show to before any
' mapping.
Imports ZENLETIX.SpikemarkCore.Persistence.Common
Imports ZENLETIX.SpikemarkCore.Persistence.V2
Imports ZENLETIX.SpikemarkCore.OpenSoundControl
Imports ZENLETIX.SpikemarkCore.Movements
Imports ZENLETIX.SpikemarkCore.Persistence.V2.Models
Imports ZENLETIX.SpikemarkCore.Persistence.V2.Models.CueLinks
Imports ZENLETIX.SpikemarkCore.PosiStageNet
Imports ZENLETIX.SpikemarkCore.ShowControlOutput
Imports ZENLETIX.SpikemarkCore.Triggers
Imports ZENLETIX.SpikemarkCore.UDPShowControl
Imports OldModels = ZENLETIX.SpikemarkCore.Persistence.V2.Models

Namespace Persistence.V3
Public Class Version3Converter
    Implements ILoader

    ''' <summary>
    ''' Wires the mapper graph: the motor, motor-group, old-cue, link, fx-action and showstopper
    ''' mappers are composites whose sub-mappers are set through casts to their concrete types. The
    ''' motor-group mapper and the group-movement mapper each get their own MotorDataMapper and
    ''' MotorMoveDataMapper instances rather than sharing the top-level ones.
    ''' </summary>
    Public Sub New()
        MotorMapper = New MotorDataMapper()
        DirectCast(MotorMapper, MotorDataMapper).SpikeMapper = New SpikeDataMapper()
        DirectCast(MotorMapper, MotorDataMapper).DriveMapper = New DriveDataMapper()
        DirectCast(MotorMapper, MotorDataMapper).SceneryMapper = New SceneryDataConversionMapper()
        FxMapper = New FxDataMapper()

        MsgMapper = New MessengerDataMapper()
        OSCStagehandMapper = New OSCStagehandDataMapper()
        ModbusMapper = New ModbusDataMapper()

        MotorGroupMapper = New MotorGroupDataMapper()
        DirectCast(MotorGroupMapper, MotorGroupDataMapper).MotorMapper = New MotorDataMapper()
        DirectCast(MotorGroupMapper, MotorGroupDataMapper).MotorMapper.SpikeMapper = New SpikeDataMapper()
        DirectCast(MotorGroupMapper, MotorGroupDataMapper).MotorMapper.DriveMapper = New DriveDataMapper()
        DirectCast(MotorGroupMapper, MotorGroupDataMapper).MotorMapper.SceneryMapper = New SceneryDataConversionMapper()

        OldCueMapper = New OldCueDataMapper()
        DirectCast(OldCueMapper, OldCueDataMapper).MotorMoveMapper = New MotorMoveDataMapper()
        DirectCast(OldCueMapper, OldCueDataMapper).MotorMoveMapper.AmpMapper = New AmpsDataMapper()
        DirectCast(OldCueMapper, OldCueDataMapper).MotorMoveMapper.HzMapper = New HzDataMapper()
        DirectCast(OldCueMapper, OldCueDataMapper).FxMoveMpaper = New FxMoveDataMapper()
        DirectCast(OldCueMapper, OldCueDataMapper).MesgMoveMapper = New MessengerMoveDataMapper()
        DirectCast(OldCueMapper, OldCueDataMapper).OSCMoveMapper = New OSCMessageMovementDataMapper()
        DirectCast(OldCueMapper, OldCueDataMapper).ModbusMoveMapper = New ModbusMovementDataMapper()
        DirectCast(OldCueMapper, OldCueDataMapper).GroupMoveMapper = New GroupMoveDataMapper()
        DirectCast(OldCueMapper, OldCueDataMapper).GroupMoveMapper.MotorMoveMapper = New MotorMoveDataMapper()
        DirectCast(OldCueMapper, OldCueDataMapper).GroupMoveMapper.MotorMoveMapper.AmpMapper = New AmpsDataMapper()
        DirectCast(OldCueMapper, OldCueDataMapper).GroupMoveMapper.MotorMoveMapper.HzMapper = New HzDataMapper()

        ' The link mapper has one sub-mapper per link kind; ConvertLinkToTrigger later handles the
        ' same four kinds: position, completion, time and input.
        LinkMapper = New BaseCueLinkDataMapper()
        DirectCast(LinkMapper, BaseCueLinkDataMapper).CompletionLinkDataMapper = New CompletionLinkDataMapper()
        DirectCast(LinkMapper, BaseCueLinkDataMapper).InputLinkDataMapper = New InputCueLinkDataMapper()
        DirectCast(LinkMapper, BaseCueLinkDataMapper).PositionLinkDataMapper = New PositionCueLinkDataMapper()
        DirectCast(LinkMapper, BaseCueLinkDataMapper).TimeLinkDataMapper = New TimeCueLinkDataMapper()

        FxActionMapper = New FxBaseActionDataMapper()
        DirectCast(FxActionMapper, FxBaseActionDataMapper).ActivateFxOutputMapper = New ActivateFxOutputDataMapper()
        DirectCast(FxActionMapper, FxBaseActionDataMapper).DeactivateStagehandMapper = New DisableStagehandDataMapper()
        DirectCast(FxActionMapper, FxBaseActionDataMapper).DisableFxOutputMapper = New DisableFxOutputDataMapper()
        DirectCast(FxActionMapper, FxBaseActionDataMapper).RunCueMapper = New RunCueDataMapper()
        DirectCast(FxActionMapper, FxBaseActionDataMapper).RunNextCueMapper = New RunNextCueDataMapper()
        DirectCast(FxActionMapper, FxBaseActionDataMapper).SoftStopMapper = New SoftStopDataMapper()

        PresetMapper = New PresetDataMapper()

        WatchoutMapper = New WatchoutDataMapper()
        UDPShowControlMapper = New UDPShowControlDataMapper()
        PSNMapper = New PSNDataMapper()
        OSCMapper = New OSCDataMapper()
        ShowstopperMapper = New ShowstoppernetDataMapper()
        AddressableEStopMapper = New ShowstopperDataMapper()
        DirectCast(AddressableEStopMapper, ShowstopperDataMapper).ShowstopperNodeMapper = New ShowstopperNodeDataMapper()
        OSCInputTrigger = New OSCInputDataMapper()
    End Sub

    ''' <summary>
    ''' Every mapper property can be replaced through ILoader, but Load casts several of them to
    ''' their concrete types. A different implementation of OldCueMapper, LinkMapper,
    ''' FxActionMapper, PresetMapper, WatchoutMapper, UDPShowControlMapper, PSNMapper, OSCMapper or
    ''' OSCInputTrigger therefore makes Load throw InvalidCastException.
    ''' </summary>
    Public Property MotorMapper As IMotorDataMapper Implements ILoader.MotorMapper

    Public Property FxMapper As IFxDataMapper Implements ILoader.FxMapper

    Public Property MsgMapper As IMessengerDataMapper Implements ILoader.MsgMapper

    Public Property OSCStagehandMapper As IOSCStagehandDataMapper Implements ILoader.OSCStagehandMapper

    Public Property ModbusMapper As IModbusDataMapper Implements ILoader.ModbusMapper

    ''' <summary>
    ''' Load copies this onto motors, fx, Modbus effects, motor groups and the cue selection
    ''' manager, and uses it to pick the logged simulator or live message. Messengers and OSC
    ''' stagehands are added without it.
    ''' </summary>
    Public Property IsSimulating As Boolean Implements ILoader.IsSimulating

    ''' <summary>
    ''' The links between the old cues being converted, which the show keeps apart from its own
    ''' cue links.
    ''' </summary>
    Private ReadOnly Property OldLinks As OldModels.CueLinks.CueLinkCollection
        Get
            ' DirectCast throws InvalidCastException if the show singleton does not implement
            ' ICueLinkProvider. The singleton is read again on each access.
            Return DirectCast(Show.Instance, OldModels.CueLinks.ICueLinkProvider).Links
        End Get
    End Property

    Public Property MotorGroupMapper As IMotorGroupDataMapper Implements ILoader.MotorGroupMapper

    Public Property OldCueMapper As IOldCueDataMapper Implements ILoader.OldCueMapper

    Public Property LinkMapper As IBaseCueLinkDataMapper Implements ILoader.LinkMapper

    Public Property FxActionMapper As IFxBaseActionDataMapper Implements ILoader.FxActionMapper

    Public Property PresetMapper As IPresetDataMapper Implements ILoader.PresetMapper

    Public Property WatchoutMapper As IWatchoutDataMapper Implements ILoader.WatchoutMapper

    Public Property UDPShowControlMapper As IUDPShowControlDataMapper Implements ILoader.UDPShowControlMapper

    Public Property PSNMapper As IPSNDataMapper Implements ILoader.PSNMapper

    Public Property OSCMapper As IOSCDataMapper Implements ILoader.OSCMapper

    Public Property ShowstopperMapper As IDataMapper Implements ILoader.ShowstopperMapper

    Public Property AddressableEStopMapper As IShowstopperDataMapper Implements ILoader.AddressableEStopMapper

    Public Property OSCInputTrigger As IOSCInputDataMapper Implements ILoader.OSCInputTrigger

    Public Function Load(xDoc As XDocument, settings As List(Of ISettings)) As Show Implements ILoader.Load
        ' Loading always starts from an emptied show with a fresh playback. Cues built later
        ' attach their go triggers to playback number 1.
        Show.Instance.ClearShow()
        Show.Instance.PlaybackManager.AddPlayback()

        ' This is the mode in effect before loading. The value parsed from the file replaces it
        ' below and is written back once everything else is restored.
        Dim runOnlyMode As Boolean = Show.Instance.RunOnlyMode

        ' Each of these mappers is handed the current show before any mapping starts. The
        ' stagehand, motor-group and showstopper mappers are not given it.
        DirectCast(OldCueMapper, OldCueDataMapper).Show = Show.Instance
        DirectCast(LinkMapper, BaseCueLinkDataMapper).Show = Show.Instance
        DirectCast(FxActionMapper, FxBaseActionDataMapper).Show = Show.Instance
        DirectCast(PresetMapper, PresetDataMapper).Show = Show.Instance
        DirectCast(WatchoutMapper, WatchoutDataMapper).Show = Show.Instance
        DirectCast(UDPShowControlMapper, UDPShowControlDataMapper).Show = Show.Instance
        DirectCast(PSNMapper, PSNDataMapper).Show = Show.Instance
        DirectCast(OSCMapper, OSCDataMapper).Show = Show.Instance
        DirectCast(OSCInputTrigger, OSCInputDataMapper).Show = Show.Instance

        ' Each dimension starts from the show's current value, passed by reference to ParseDouble.
        ' The XML axis Value gives the first matching element's text, or Nothing when the file has
        ' none.
        Dim stageDouble As Double = Show.Instance.Stage.StageDepth
        XMLHelper.ParseDouble(stageDouble, xDoc...<stageDepth>.Value)
        Show.Instance.Stage.StageDepth = stageDouble
        stageDouble = Show.Instance.Stage.StageWidth
        XMLHelper.ParseDouble(stageDouble, xDoc...<stageWidth>.Value)
        Show.Instance.Stage.StageWidth = stageDouble
        stageDouble = Show.Instance.Stage.StageHeight
        XMLHelper.ParseDouble(stageDouble, xDoc...<stageHeight>.Value)
        Show.Instance.Stage.StageHeight = stageDouble

        ' The file's mode is applied at once, so the rest of the load runs under it. It is also
        ' kept in runOnlyMode.
        Dim runOnlyValue As Boolean = Show.Instance.RunOnlyMode
        XMLHelper.ParseBoolean(runOnlyValue, xDoc...<runOnlyMode>.Value)
        Show.Instance.RunOnlyMode = runOnlyValue
        runOnlyMode = runOnlyValue


        ' Stagehands are added in this order: motors, fx, messengers, OSC stagehands, Modbus
        ' effects, then motor groups, all before any cue is mapped. In each loop a mapper result
        ' of Nothing is skipped.
        Dim motorElementList = xDoc...<motor>
        Dim loadedMotor As Motor
        For Each motorElement In motorElementList
            loadedMotor = MotorMapper.Load(motorElement)

            If Not loadedMotor Is Nothing Then
                loadedMotor.IsSimulating = Me.IsSimulating
                Show.Instance.Stagehands.Add(loadedMotor)
            End If
        Next

        Dim fxElementList = xDoc...<fx>
        Dim loadedFx As Fx
        For Each fxElement In fxElementList
            loadedFx = FxMapper.Load(fxElement)
            If Not loadedFx Is Nothing Then
                loadedFx.IsSimulating = Me.IsSimulating
                Show.Instance.Stagehands.Add(loadedFx)
            End If
        Next

        Dim messengerElementList = xDoc...<messenger>
        Dim msg As Messenger
        For Each messengerElement In messengerElementList
            msg = MsgMapper.Load(messengerElement)
            If Not msg Is Nothing Then
                Show.Instance.Stagehands.Add(msg)
            End If
        Next

        Dim oscStagehandElementList = xDoc...<oscStagehand>
        Dim osc As OSCStagehand
        For Each stagehandElement In oscStagehandElementList
            osc = OSCStagehandMapper.Load(stagehandElement)

            If osc IsNot Nothing Then
                Show.Instance.Stagehands.Add(osc)
            End If
        Next

        Dim modbusEffectElementList = xDoc...<modbusEffect>
        Dim loadedModbusEffect As ModbusEffect
        For Each modbusEffectElement In modbusEffectElementList
            loadedModbusEffect = ModbusMapper.Load(modbusEffectElement)

            If loadedModbusEffect IsNot Nothing Then
                loadedModbusEffect.IsSimulating = Me.IsSimulating
                Show.Instance.Stagehands.Add(loadedModbusEffect)
            End If
        Next

        Dim motorGroupElementList = xDoc...<motorGroup>
        Dim loadedMotorGroup As MotorGroup
        For Each motorGroupElement In motorGroupElementList
            loadedMotorGroup = MotorGroupMapper.Load(motorGroupElement)
            If Not loadedMotorGroup Is Nothing Then
                loadedMotorGroup.IsSimulating = Me.IsSimulating
                Show.Instance.Stagehands.Add(loadedMotorGroup)
            End If
        Next

        ' Cues go into the old-model list through InsertOrdered. They are only an intermediate
        ' form and are cleared once the new cues are built.
        Dim cueElementList = xDoc...<cue>
        For Each cueElement In cueElementList
            Show.Instance.OldCues.InsertOrdered(OldCueMapper.Load(cueElement))
        Next

        Dim linkElementList = xDoc...<link>

        For Each linkElement In linkElementList
            Dim link As OldModels.CueLinks.BaseCueLink = LinkMapper.Load(linkElement)
            ' A link of no known type loads as Nothing and is skipped.
            If link Is Nothing Then Continue For
            ' If Add throws, the link is logged and removed again, and loading goes on with the
            ' next link.
            Try
                OldLinks.Add(link)
            Catch ex As Exception
                Global.ZENLETIX.Logging.ActivityLog.LogError(Me, "Error loading links from show file:")
                Global.ZENLETIX.Logging.ActivityLog.LogException(ex)
                OldLinks.Remove(link)
            End Try
        Next

        ' Removal waits for the loop below, so OldLinks is not changed while it is being
        ' enumerated.
        Dim linksToRemove As New List(Of OldModels.CueLinks.BaseCueLink)

        'Check for circular references - if links contains a child cue that also is links parent cue, this is not allowed!
        For Each checkedCue As OldCue In Show.Instance.OldCues
            Dim links As List(Of OldModels.CueLinks.BaseCueLink) = OldLinks.GetLinksForParentCue(checkedCue)
            If links.Count < 1 Then
                Continue For
            End If

            ' The check looks one link ahead. With links A→B and B→A, checking A removes A→B and
            ' checking B removes B→A, so both go. A self link A→A is also removed. A link that
            ' matches twice is listed twice and removed twice.
            For Each link In links
                ' Only links whose exact type is InputCueLink are exempt; the GetType comparison
                ' does not match subclasses.
                If link.GetType Is GetType(OldModels.CueLinks.InputCueLink) Then
                    Continue For
                End If

                For Each linkOut In OldLinks.GetLinksForParentCue(link.ChildOldCue)

                    If linkOut.ChildOldCue.ID.Equals(checkedCue.ID) Then
                        linksToRemove.Add(link)
                    End If
                Next
            Next
        Next

        ' ToList iterates a copy, and each removed link is logged using its string form.
        For Each removeLink In linksToRemove.ToList()
            Global.ZENLETIX.Logging.ActivityLog.LogError(Me, String.Format("Circular reference detected in show file. Removing {0}", removeLink))
            OldLinks.Remove(removeLink)
        Next


        ' Holds the IDs of old cues already placed in a converted cue's tree, so cues reached
        ' through a chain are not converted again on their own.
        Dim loadedIDs As New List(Of Double)

        Try
            For Each cueItem In Show.Instance.OldCues
                cueItem = DirectCast(cueItem, OldCue)
                If loadedIDs.Contains(cueItem.ID) Then
                    Continue For
                End If

                ' Whichever member of a chain comes first, conversion starts from its head. With
                ' links 1→2 and 2→3, meeting cue 2 first walks up to cue 1, builds Cue 1 with
                ' steps for 1, 2 and 3, and records IDs 1, 2 and 3, so cues 1 and 3 are skipped
                ' later.
                Dim headCue As OldCue = GetHeadCue(cueItem)
                ' The new cue's number is the head's old ID.
                Dim newCue As Cue = BuildCueFromOldCue(headCue.ID, headCue)
                Dim newStep As SequenceStep

                ' The new cue gets a go trigger on playback 1 whose executee is a Sequence. Its
                ' first step holds the head cue's movements, and the preset loop below depends on
                ' this same shape.
                newStep = DirectCast(newCue.AddNewPlaybackGoTrigger(Show.Instance.PlaybackManager.GetPlaybackByNumber(1)).Executee, Sequence).AddNewSequenceStep

                loadedIDs.AddRange(BuildSequenceTreeBreadthFirst(newStep, headCue))
                Show.Instance.Cues.Add(newCue)
            Next
        Catch ex As Exception
            Global.ZENLETIX.Logging.ActivityLog.LogError(Me, "Error building the cue list and sequence step trees")
            Global.ZENLETIX.Logging.ActivityLog.LogException(ex)
            Show.Instance.OldCues.Clear()
            OldLinks.Clear()
            Throw ex
        End Try

        ' After a successful build the old cues and links are no longer needed. The rest of the
        ' load works only with the new cues.
        Show.Instance.OldCues.Clear()
        OldLinks.Clear()

        ' Fx actions are mapped after the new cues exist, and the mapper's return value is not
        ' used here.
        Dim fxActionElementList = xDoc...<fxaction>
        For Each fxActionElement In fxActionElementList
            FxActionMapper.Load(fxActionElement)
        Next

        Dim presetElementList = xDoc...<preset>
        For Each presetElement In presetElementList
            Dim baseCue As Double = 0.0
            XMLHelper.ParseDouble(baseCue, presetElement.<baseCue>.Value)

            ' Cue numbers are matched within 0.001. A new cue's number is its head old cue's ID,
            ' so a preset based on a cue that became a later step of a chain (for example cue 2 in
            ' 1→2) finds no Cue and is dropped.
            Dim parentCue As Cue = Show.Instance.Cues.FirstOrDefault(Function(c) Doubles.AreEqual(c.CueNumber, baseCue, 0.001))

            If parentCue IsNot Nothing Then
                ' Only the shape built above is accepted: the first child must be a
                ' PlaybackGoTrigger executing a Sequence. Any other shape skips the preset without
                ' logging.
                Dim playbackGo As PlaybackGoTrigger = TryCast(parentCue.Children.FirstOrDefault, PlaybackGoTrigger)

                If playbackGo IsNot Nothing Then
                    Dim seq As Sequence = TryCast(playbackGo.Executee, Sequence)

                    If seq IsNot Nothing Then
                        'Did we create a playback for the cue this preset is based on
                        Dim newPreset As Preset = New Preset(seq)
                        Dim name As String = ""
                        Dim descript As String = ""

                        XMLHelper.ParseString(name, presetElement.<name>.Value)
                        XMLHelper.ParseString(descript, presetElement.<description>.Value)
                        ' The file's name is stored in Description and its description in Notes.
                        newPreset.Description = name
                        newPreset.Notes = descript

                        Show.Instance.Presets.Add(newPreset)
                    End If
                End If
            End If
        Next

        ' Only the first watchout element is used. watchoutControl stays Nothing when the file has
        ' none, because an unassigned reference local in VB starts as Nothing.
        Dim watchoutElementList = xDoc...<watchout>
        Dim watchoutControl As WatchoutController
        If (watchoutElementList.Any) Then
            watchoutControl = WatchoutMapper.Load(watchoutElementList.First)
        End If

        'Bring over the settings from this controller
        If Not watchoutControl Is Nothing Then
            ' The parsed controller only carries settings. Its connection is stopped, its settings
            ' are copied into the show's controller, and the show's connection is started only if
            ' the parsed one was sending.
            Dim wasSending As Boolean = watchoutControl.Connection.IsSending
            watchoutControl.Connection.StopSendingMessages()

            Show.Instance.WatchoutController.CopyFrom(watchoutControl)

            If wasSending Then Show.Instance.WatchoutController.Connection.StartSendingMessages()
        End If

        ' The same pattern as Watchout applies: the first element only, with settings copied into
        ' the show's UDP controller.
        Dim udpControlElementList = xDoc...<udpShowControl>
        Dim udpControl As UDPShowControlController
        If (udpControlElementList.Any) Then
            udpControl = UDPShowControlMapper.Load(udpControlElementList.First)
        End If

        'Bring over the settings from this controller
        If Not udpControl Is Nothing Then
            Dim wasSending As Boolean = udpControl.Connection.IsSending
            udpControl.Connection.StopSendingMessages()
            Show.Instance.UDPController.CopyFrom(udpControl)
            If wasSending Then Show.Instance.UDPController.Connection.StartSendingMessages()
        End If

        ' The same pattern applies for PosiStageNet, copied into the show's PSN controller.
        Dim psnElementList = xDoc...<psn>
        Dim psnControl As PSNController
        If (psnElementList.Any) Then
            psnControl = PSNMapper.Load(psnElementList.First)
        End If

        'Bring over the settings from this controller
        If Not psnControl Is Nothing Then
            Dim wasSending As Boolean = psnControl.Connection.IsSending
            psnControl.Connection.StopSendingMessages()
            Show.Instance.PSNController.CopyFrom(psnControl)
            If wasSending Then Show.Instance.PSNController.Connection.StartSendingMessages()
        End If

        ' The same pattern applies for OSC, copied into the show's OSC controller.
        Dim oscElementList = xDoc...<osc>
        Dim oscControl As OSCController
        If (oscElementList.Any) Then
            oscControl = OSCMapper.Load(oscElementList.First)
        End If

        If Not oscControl Is Nothing Then
            Dim wasSending As Boolean = oscControl.Connection.IsSending
            oscControl.Connection.StopSendingMessages()
            Show.Instance.OSCController.CopyFrom(oscControl)
            If wasSending Then Show.Instance.OSCController.Connection.StartSendingMessages()
        End If

        ' The addressable showstopper is created from the first element with Nothing as the second
        ' argument and passed to ChangeShowstopper. Nothing changes when the file has no such
        ' element.
        Dim addressableEStopElementList = xDoc...<showstopper>

        If (addressableEStopElementList.Any) Then
            Dim eStopValue As Object
            eStopValue = AddressableEStopMapper.Create(addressableEStopElementList.First, Nothing)
            Show.Instance.ChangeShowstopper(eStopValue)
        End If

        ' Each settings object reads its own values from the whole document, in list order, after
        ' the show content is in place.
        For Each modelSetting In settings
            modelSetting.Load(xDoc)
        Next

        Dim simulationStatusMessage As String = If(IsSimulating, "Running in simulator", "Running live")
        Global.ZENLETIX.Logging.ActivityLog.LogInfo(Me, simulationStatusMessage)

        ' Selects the first cue, or Nothing when no cue was built.
        Show.Instance.CueSelectionManager.SelectedCue = Show.Instance.Cues.FirstOrDefault
        ' The dirty status is reset only after all content is loaded; the run-only mode, the
        ' selection manager's simulation flag and OnShowLoad follow it.
        Show.Instance.ResetDirtyStatus()

        Show.Instance.RunOnlyMode = runOnlyMode

        Show.Instance.CueSelectionManager.IsSimulating = Me.IsSimulating

        ' OnShowLoad runs before the showstopper-net values are loaded, so those values are not
        ' yet in place when it runs.
        Show.Instance.OnShowLoad()

        Dim showstopperNetElementList = xDoc...<showstopperNet>
        If (showstopperNetElementList.Any) Then
            ' Create takes the first showstopperNet element and Nothing, and its result goes to
            ' LoadPersistentValues as-is.
            Dim showstopperNetSaveData As Object = ShowstopperMapper.Create(showstopperNetElementList.First, Nothing)

            Show.Instance.ShowstopperNet.LoadPersistentValues(showstopperNetSaveData)
        End If
        Return Show.Instance
    End Function

    ''' <summary>
    ''' Walks parent links recursively until it reaches a cue with no parent. If 3's parent is 2 and
    ''' 2's parent is 1, GetHeadCue(3) returns 1; a cue with no parent is its own head.
    ''' </summary>
    Private Function GetHeadCue(ByVal sourceCue As OldCue) As OldCue
        Dim parent As OldCue = OldLinks.GetParentCueForChildCue(sourceCue)

        If parent Is Nothing Then
            Return sourceCue
        End If

        Return GetHeadCue(parent)
    End Function

    ''' <summary>
    ''' Recursive variant: it builds the step for cueToAdd, then for each outgoing link adds a
    ''' trigger to currentStep and recurses into the step that trigger executes. It returns the IDs
    ''' in depth-first order; for 1→2, 1→3 and 2→4 that is 1, 2, 4, 3.
    ''' </summary>
    Private Function BuildSequenceTreeDepthFirst(ByVal currentStep As SequenceStep, ByVal cueToAdd As OldCue) As List(Of Double)
        If cueToAdd Is Nothing Then
            Return New List(Of Double)
        End If

        Dim loadedCues As New List(Of Double) From {
            cueToAdd.ID
        }

        BuildStepFromOldCue(currentStep, cueToAdd)

        Dim links As List(Of OldModels.CueLinks.BaseCueLink) = OldLinks.GetLinksForParentCue(cueToAdd)

        For Each link In links
            Dim child As OldCue = link.ChildOldCue
            Dim trigger As BaseTrigger = ConvertLinkToTrigger(link, currentStep)

            ' Links of unknown type yield no trigger and are skipped together with their child's
            ' subtree.
            If trigger Is Nothing Or child Is Nothing Then
                Continue For
            End If

            ' The cast assumes every trigger added to a step executes a new SequenceStep, and
            ' throws InvalidCastException otherwise.
            Dim newStep As SequenceStep = DirectCast(trigger.Executee, SequenceStep)

            'Make a step, add actions to it based on the actions executed by the link
            loadedCues.AddRange(BuildSequenceTreeDepthFirst(newStep, child))
        Next

        Return loadedCues
    End Function

    ''' <summary>
    ''' Iterative breadth-first build used by Load. The queue holds links still to convert, and
    ''' linksToSteps maps each queued link to the step built for its parent cue, where its trigger
    ''' is attached. For head 1 with links 1→2, 1→3 and 2→4, triggers go on step 1 for 2 and 3, then
    ''' on step 2 for 4, and the result is 1, 2, 3, 4.
    ''' </summary>
    Private Function BuildSequenceTreeBreadthFirst(ByVal firstStep As SequenceStep, ByVal cueToAdd As OldCue) As List(Of Double)
        If cueToAdd Is Nothing Then
            Return New List(Of Double)
        End If

        Dim loadedCues As New List(Of Double) From {
            cueToAdd.ID
        }
        Dim linksToSteps As New Dictionary(Of OldModels.CueLinks.BaseCueLink, SequenceStep)
        Dim linksToProcess As New Queue(Of OldModels.CueLinks.BaseCueLink)()

        BuildStepFromOldCue(firstStep, cueToAdd)

        For Each link In OldLinks.GetLinksForParentCue(cueToAdd)
            linksToProcess.Enqueue(link)
            linksToSteps.Add(link, firstStep)
        Next

        ' These are declared as Object, so member calls on them are late bound and resolved at run
        ' time.
        Dim currentLink As Object = Nothing
        Dim child As Object = Nothing
        Dim parentStep As Object = Nothing

        Do While linksToProcess.Count > 0
            currentLink = linksToProcess.Dequeue()
            child = currentLink.ChildOldCue
            parentStep = linksToSteps(currentLink)

            ' A child's ID is recorded before its link is converted. A cue whose link yields no
            ' trigger therefore still counts as loaded and does not start a Cue of its own.
            loadedCues.Add(child.ID)

            Dim trigger As BaseTrigger = ConvertLinkToTrigger(currentLink, parentStep)

            ' Skipping here also drops that child's own links, since they are never queued.
            If trigger Is Nothing Or child Is Nothing Then
                Continue Do
            End If

            Dim stp As SequenceStep = DirectCast(trigger.Executee, SequenceStep)

            BuildStepFromOldCue(stp, child)

            For Each link In OldLinks.GetLinksForParentCue(child)
                linksToProcess.Enqueue(link)
                ' Dictionary.Add throws ArgumentException if the same link is queued twice, which
                ' happens when a cue with outgoing links is reached through more than one link.
                ' Load's Try then ends the whole conversion.
                linksToSteps.Add(link, stp)
            Next
        Loop

        Return loadedCues
    End Function

    ''' <summary>
    ''' Only the color and the description carry over. Ampersands are stripped from the description,
    ''' so "Fly &amp; Out" becomes "Fly  Out" with two spaces, and the result is stored as Notes.
    ''' </summary>
    Private Function BuildCueFromOldCue(ByVal newNumber As Double, ByVal sourceCue As OldCue) As Cue
        Dim newCue As New Cue(newNumber) With {
            .Color = sourceCue.Color
        }

        Dim sanitizedDescription As String = sourceCue.Description.Replace("&", "")

        newCue.Notes = sanitizedDescription

        Return newCue
    End Function

    ''' <summary>
    ''' Copies each old movement into a new movement on the step. The type tests are independent
    ''' Ifs, not ElseIf, so each movement is tested against every old type.
    ''' </summary>
    Private Sub BuildStepFromOldCue(ByVal stp As SequenceStep, ByVal sourceCue As OldCue)
        Dim oldMotorMove As OldMotorMovement
        Dim oldGroupMove As OldGroupMovement
        Dim oldFxMove As OldFxMovement
        Dim oldMessengerMove As OldMessengerMovement
        Dim oscMesssageMovement As OldOSCMessageMovement
        Dim oldModbusWriteCoilMove As OldModbusWriteCoilMovement

        For Each childMovement As OldMovement In sourceCue.Children
            oldMotorMove = TryCast(childMovement, OldMotorMovement)

            If Not oldMotorMove Is Nothing Then
                ' Motor moves carry position, speed, acceleration and deceleration; the fx,
                ' messenger, OSC and Modbus moves below carry only Position.
                Dim mm As MotorMovement = stp.AddNewMotorMovement(oldMotorMove.Motor)
                mm.Position = oldMotorMove.Position
                mm.Speed = oldMotorMove.Speed
                mm.Acceleration = oldMotorMove.Acceleration
                mm.Deceleration = oldMotorMove.Deceleration
            End If

            oldGroupMove = TryCast(childMovement, OldGroupMovement)

            If Not oldGroupMove Is Nothing Then
                ' AddNewGroupMovement supplies the group's motor movements. Each takes its values
                ' from the old group move's child for the same motor, and one with no match keeps
                ' the values it was created with.
                Dim gm As GroupMovement = stp.AddNewGroupMovement(oldGroupMove.Stagehand)

                For Each mov As MotorMovement In gm.Children
                    Dim oldMov As OldMotorMovement = oldGroupMove.FindChildMoveByMotor(mov.Motor)
                    If oldMov IsNot Nothing Then
                        mov.Position = oldMov.Position
                        mov.Speed = oldMov.Speed
                        mov.Acceleration = oldMov.Acceleration
                        mov.Deceleration = oldMov.Deceleration
                    End If
                Next
            End If

            oldFxMove = TryCast(childMovement, OldFxMovement)

            If Not oldFxMove Is Nothing Then
                stp.AddNewFxMovement(oldFxMove.Fx).Position = oldFxMove.Position
            End If

            oldMessengerMove = TryCast(childMovement, OldMessengerMovement)

            If oldMessengerMove IsNot Nothing Then
                stp.AddNewMessengerMovement(oldMessengerMove.Messenger).Position = oldMessengerMove.Position
            End If

            oscMesssageMovement = TryCast(childMovement, OldOSCMessageMovement)

            If oscMesssageMovement IsNot Nothing Then
                stp.AddNewOSCMovement(oscMesssageMovement.Messenger).Position = oscMesssageMovement.Position
            End If

            oldModbusWriteCoilMove = TryCast(childMovement, OldModbusWriteCoilMovement)

            If oldModbusWriteCoilMove IsNot Nothing Then
                ' The Modbus movement is added for the Stagehand read from the base OldMovement.
                stp.AddNewModbusWriteCoilMovement(childMovement.Stagehand).Position = oldModbusWriteCoilMove.Position
            End If
        Next
    End Sub

    ''' <summary>
    ''' Maps each link kind onto a trigger attached to stp, the step built for the link's parent
    ''' cue. Links of any other kind return Nothing, which both tree builders skip. newTrigger is an
    ''' Object and the old links are narrowed implicitly, so the property sets and casts are checked
    ''' only at run time.
    ''' </summary>
    Private Function ConvertLinkToTrigger(ByVal oldLink As OldModels.CueLinks.BaseCueLink, ByVal stp As SequenceStep) As BaseTrigger
        Dim newTrigger As Object = Nothing
        If oldLink.LinkType = OldModels.CueLinks.CueLinkType.position Then
            Dim oldPositionLink As OldModels.CueLinks.MotorPositionCueLink = oldLink

            newTrigger = stp.AddNewPositionTrigger(oldPositionLink.MotorToWatch)
            newTrigger.WatchPosition = oldPositionLink.Position

        ElseIf oldLink.LinkType = OldModels.CueLinks.CueLinkType.completion Then
            ' A completion link becomes a state trigger that watches stp itself reach Complete.
            newTrigger = stp.AddNewStateTrigger(stp)
            newTrigger.WatchState = StateTrigger.StateTriggerStates.Complete

        ElseIf oldLink.LinkType = OldModels.CueLinks.CueLinkType.time Then
            Dim oldTimeLink As OldModels.CueLinks.TimeCueLink = oldLink

            newTrigger = stp.AddNewDelayTrigger()
            ' Seconds become milliseconds: a 2.5 s link gives a DelayMs of 2500.
            newTrigger.DelayMs = oldTimeLink.DelaySeconds * 1000

        ElseIf oldLink.LinkType = OldModels.CueLinks.CueLinkType.input Then
            Dim oldInputLink As OldModels.CueLinks.InputCueLink = oldLink

            newTrigger = stp.AddNewFxInputTrigger(oldInputLink.FxToWatch)
            newTrigger.WatchInput = oldInputLink.Input
        End If

        Return newTrigger
    End Function
End Class
End Namespace
