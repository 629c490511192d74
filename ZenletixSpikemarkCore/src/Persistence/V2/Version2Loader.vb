' Rebuilds the shared Show singleton from a version-2 XML show document. The constructor builds a
' tree of data mappers, with sub-mappers hung on their parents, and Load drives them in a fixed
' order. Load first clears the show and gives the singleton to the mappers that take it. It then
' reads stage size, stagehands, old cues, links, effect actions, the single-instance network
' controllers and emergency-stop configuration, and then each settings loader. Run-only mode, the
' selected cue and dirty status are applied last, and the same singleton is returned.
Imports Zenletix.SpikemarkCore.Persistence.Common
Imports ZENLETIX.Logging

Namespace Persistence.V2
    ''' <summary>
    ''' Every mapper is a public settable property, so a caller can swap one between construction
    ''' and Load; Load uses whatever is assigned at that moment.
    ''' </summary>
    Public Class Version2Loader
        Implements ILoader

        Public Property MotorMapper As IMotorDataMapper Implements ILoader.MotorMapper
        Public Property FxMapper As IFxDataMapper Implements ILoader.FxMapper
        Public Property MsgMapper As IMessengerDataMapper Implements ILoader.MsgMapper
        Public Property OSCStagehandMapper As IOSCStagehandDataMapper Implements ILoader.OSCStagehandMapper
        Public Property ModbusMapper As IModbusDataMapper Implements ILoader.ModbusMapper
        ''' <summary>
        ''' Copied onto each loaded motor, effect, Modbus effect and motor group, and onto the cue
        ''' selection manager at the end of Load; messengers and OSC stagehands are not given it.
        ''' </summary>
        Public Property IsSimulating As Boolean Implements ILoader.IsSimulating
        Public Property MotorGroupMapper As IMotorGroupDataMapper Implements ILoader.MotorGroupMapper
        Public Property OldCueMapper As IOldCueDataMapper Implements ILoader.OldCueMapper
        Public Property LinkMapper As IBaseCueLinkDataMapper Implements ILoader.LinkMapper
        Public Property FxActionMapper As IFxBaseActionDataMapper Implements ILoader.FxActionMapper
        Public Property PresetMapper As IPresetDataMapper Implements ILoader.PresetMapper
        Public Property WatchoutMapper As IWatchoutDataMapper Implements ILoader.WatchoutMapper
        Public Property UDPShowControlMapper As IUDPShowControlDataMapper Implements ILoader.UDPShowControlMapper
        Public Property PSNMapper As IPSNDataMapper Implements ILoader.PSNMapper
        Public Property OSCMapper As IOSCDataMapper Implements ILoader.OSCMapper
        ''' <summary>
        ''' Typed as a plain IDataMapper and used only through Create with a Nothing second
        ''' argument, unlike AddressableEStopMapper, which has a node sub-mapper.
        ''' </summary>
        Public Property ShowstopperMapper As IDataMapper Implements ILoader.ShowstopperMapper
        Public Property AddressableEStopMapper As IShowstopperDataMapper Implements ILoader.AddressableEStopMapper
        Public Property OSCInputTrigger As IOSCInputDataMapper Implements ILoader.OSCInputTrigger

        ''' <summary>
        ''' Sub-mappers are assigned as properties of their parent, so each parent must be created
        ''' before the lines that fill it in.
        ''' </summary>
        Public Sub New()
            MotorMapper = New MotorDataMapper
            MotorMapper.SpikeMapper = New SpikeDataMapper
            MotorMapper.DriveMapper = New DriveDataMapper

            FxMapper = New FxDataMapper
            MsgMapper = New MessengerDataMapper
            OSCStagehandMapper = New OSCStagehandDataMapper
            ModbusMapper = New ModbusDataMapper

            MotorGroupMapper = New MotorGroupDataMapper
            ' The group mapper gets its own MotorDataMapper chain rather than reusing MotorMapper,
            ' so changing MotorMapper later does not affect how motors inside groups are read.
            MotorGroupMapper.MotorMapper = New MotorDataMapper
            MotorGroupMapper.MotorMapper.SpikeMapper = New SpikeDataMapper
            MotorGroupMapper.MotorMapper.DriveMapper = New DriveDataMapper

            ' One sub-mapper per movement kind a cue can hold; group moves carry a second,
            ' separate motor-move chain.
            OldCueMapper = New OldCueDataMapper
            OldCueMapper.MotorMoveMapper = New MotorMoveDataMapper
            OldCueMapper.MotorMoveMapper.AmpMapper = New AmpsDataMapper
            OldCueMapper.MotorMoveMapper.HzMapper = New HzDataMapper
            ' The property name FxMoveMpaper is used exactly as the interface declares it.
            OldCueMapper.FxMoveMpaper = New FxMoveDataMapper
            OldCueMapper.MesgMoveMapper = New MessengerMoveDataMapper
            OldCueMapper.OSCMoveMapper = New OSCMessageMovementDataMapper
            OldCueMapper.ModbusMoveMapper = New ModbusMovementDataMapper
            OldCueMapper.GroupMoveMapper = New GroupMoveDataMapper
            OldCueMapper.GroupMoveMapper.MotorMoveMapper = New MotorMoveDataMapper
            OldCueMapper.GroupMoveMapper.MotorMoveMapper.AmpMapper = New AmpsDataMapper
            OldCueMapper.GroupMoveMapper.MotorMoveMapper.HzMapper = New HzDataMapper

            ' The link mapper delegates to one of four sub-mappers for completion, input, position
            ' and time links.
            LinkMapper = New BaseCueLinkDataMapper
            LinkMapper.CompletionLinkDataMapper = New CompletionLinkDataMapper
            LinkMapper.InputLinkDataMapper = New InputCueLinkDataMapper
            LinkMapper.PositionLinkDataMapper = New PositionCueLinkDataMapper
            LinkMapper.TimeLinkDataMapper = New TimeCueLinkDataMapper

            FxActionMapper = New FxBaseActionDataMapper
            FxActionMapper.ActivateFxOutputMapper = New ActivateFxOutputDataMapper
            FxActionMapper.DeactivateStagehandMapper = New DisableStagehandDataMapper
            FxActionMapper.DisableFxOutputMapper = New DisableFxOutputDataMapper
            FxActionMapper.RunCueMapper = New RunCueDataMapper
            FxActionMapper.RunNextCueMapper = New RunNextCueDataMapper
            FxActionMapper.SoftStopMapper = New SoftStopDataMapper

            PresetMapper = New PresetDataMapper

            WatchoutMapper = New WatchoutDataMapper
            UDPShowControlMapper = New UDPShowControlDataMapper
            PSNMapper = New PSNDataMapper
            OSCMapper = New OSCDataMapper
            ' ShowstopperMapper receives a ShowstoppernetDataMapper, while AddressableEStopMapper
            ' receives a ShowstopperDataMapper with its node mapper.
            ShowstopperMapper = New ShowstoppernetDataMapper
            AddressableEStopMapper = New ShowstopperDataMapper
            AddressableEStopMapper.ShowstopperNodeMapper = New ShowstopperNodeDataMapper
            OSCInputTrigger = New OSCInputDataMapper
        End Sub

        ''' <summary>
        ''' Every section is loaded into Show.Instance after ClearShow, and the returned value is
        ''' that same singleton rather than a new object.
        ''' </summary>
        Public Function Load(xDoc As XDocument, settings As List(Of ISettings)) As Show Implements ILoader.Load

            Show.Instance.ClearShow()

            ' The file's <runOnlyMode> is parsed into this value below and applied at the end.
            Dim runOnlyMode = Show.Instance.RunOnlyMode

            ' Set on every call before any mapper runs; the motor, effect, messenger, OSC
            ' stagehand, Modbus and motor group mappers are not given the show.
            OldCueMapper.Show = Show.Instance
            LinkMapper.Show = Show.Instance
            FxActionMapper.Show = Show.Instance
            PresetMapper.Show = Show.Instance
            WatchoutMapper.Show = Show.Instance
            UDPShowControlMapper.Show = Show.Instance
            PSNMapper.Show = Show.Instance
            OSCMapper.Show = Show.Instance
            OSCInputTrigger.Show = Show.Instance

            ' The ... axis searches all descendants, and .Value on the result takes the first
            ' match or Nothing when the element is absent.
            XMLHelper.ParseDouble(Show.Instance.Stage.StageDepth, xDoc...<stageDepth>.Value)
            XMLHelper.ParseDouble(Show.Instance.Stage.StageWidth, xDoc...<stageWidth>.Value)
            XMLHelper.ParseDouble(Show.Instance.Stage.StageHeight, xDoc...<stageHeight>.Value)

            ' Parsed into the local only; Show.Instance.RunOnlyMode is not touched until after
            ' ResetDirtyStatus near the end.
            XMLHelper.ParseBoolean(runOnlyMode, xDoc...<runOnlyMode>.Value)

            ' The descendant axis picks up <motor> elements at any depth, and a mapper result of
            ' Nothing is skipped rather than added.
            Dim motorsStillLoading = xDoc...<motor>
            For Each xMotor In motorsStillLoading
                Dim loadedMotor As Motor = MotorMapper.Load(xMotor)
                If loadedMotor IsNot Nothing Then
                    loadedMotor.IsSimulating = Me.IsSimulating
                    Show.Instance.Stagehands.Add(loadedMotor)
                End If
            Next

            Dim fxStillLoading = xDoc...<fx>
            For Each xFx In fxStillLoading
                Dim loadedFx = FxMapper.Load(xFx)
                If loadedFx IsNot Nothing Then
                    loadedFx.IsSimulating = Me.IsSimulating
                    Show.Instance.Stagehands.Add(loadedFx)
                End If
            Next

            Dim messengersStillLoading = xDoc...<messenger>
            For Each xMessenger In messengersStillLoading
                Dim loadedMessenger = MsgMapper.Load(xMessenger)
                If loadedMessenger IsNot Nothing Then
                    Show.Instance.Stagehands.Add(loadedMessenger)
                End If
            Next

            Dim oscStagehandsStillLoading = xDoc...<oscStagehand>
            For Each xOSCStagehand In oscStagehandsStillLoading
                Dim loadedOscStagehand = OSCStagehandMapper.Load(xOSCStagehand)
                If loadedOscStagehand IsNot Nothing Then
                    Show.Instance.Stagehands.Add(loadedOscStagehand)
                End If
            Next

            Dim modbusEffectsStillLoading = xDoc...<modbusEffect>
            For Each xModbusEffect In modbusEffectsStillLoading
                Dim loadedModbusEffect = ModbusMapper.Load(xModbusEffect)
                If loadedModbusEffect IsNot Nothing Then
                    loadedModbusEffect.IsSimulating = Me.IsSimulating
                    Show.Instance.Stagehands.Add(loadedModbusEffect)
                End If
            Next

            ' Motor groups are read after all single stagehands and added to the same Stagehands
            ' collection.
            Dim motorGroupsStillLoading = xDoc...<motorGroup>
            For Each xMotorGroup In motorGroupsStillLoading
                Dim loadedMotorGroup = MotorGroupMapper.Load(xMotorGroup)
                If loadedMotorGroup IsNot Nothing Then
                    loadedMotorGroup.IsSimulating = Me.IsSimulating
                    Show.Instance.Stagehands.Add(loadedMotorGroup)
                End If
            Next

            ' Unlike the stagehand loops, the mapper result is passed to InsertOrdered without a
            ' Nothing check.
            Dim cuesStillLoading = xDoc...<cue>
            For Each xCue In cuesStillLoading
                Show.Instance.OldCues.InsertOrdered(OldCueMapper.Load(xCue))
            Next

            Dim linksStillLoading = xDoc...<link>
            For Each xLink In linksStillLoading
                ' The return value is discarded; this mapper was handed the show above.
                LinkMapper.Load(xLink)
            Next

            Dim fxactionsStillLoading = xDoc...<fxaction>
            For Each xFxAction In fxactionsStillLoading
                ' As with links, nothing is added here; the mapper was given the show before
                ' loading began.
                FxActionMapper.Load(xFxAction)
            Next

            ' Only the first <watchout> element is read and any others are ignored; the temp
            ' variable stays Nothing when there is none.
            Dim watchoutStillLoading = xDoc...<watchout>
            Dim tempWatchoutController As UDPShowControl.WatchoutController
            If watchoutStillLoading.Any Then
                tempWatchoutController = WatchoutMapper.Load(watchoutStillLoading.First)
            End If
            If tempWatchoutController IsNot Nothing Then
                ' The show's existing controller is kept and overwritten by CopyFrom. The temp's
                ' sending state is recorded and its sending stopped before the copy. Sending is
                ' then restarted on the show's connection only if the temp had been sending. For
                ' example, IsSending True gives a restart, and False leaves the show's connection
                ' as CopyFrom left it.
                Dim watchoutWasSending = tempWatchoutController.Connection.IsSending
                tempWatchoutController.Connection.StopSendingMessages()
                Show.Instance.WatchoutController.CopyFrom(tempWatchoutController)
                If watchoutWasSending Then
                    Show.Instance.WatchoutController.Connection.StartSendingMessages()
                End If
            End If

            Dim udpShowControlStillLoading = xDoc...<udpShowControl>
            Dim tempUDPShowControlController As UDPShowControl.UDPShowControlController
            If udpShowControlStillLoading.Any Then
                ' Same pattern as Watchout: first element only, copied into
                ' Show.Instance.UDPController with sending paused and conditionally restarted.
                tempUDPShowControlController = UDPShowControlMapper.Load(udpShowControlStillLoading.First)
            End If
            If tempUDPShowControlController IsNot Nothing Then
                Dim udpShowControlWasSending = tempUDPShowControlController.Connection.IsSending
                tempUDPShowControlController.Connection.StopSendingMessages()
                Show.Instance.UDPController.CopyFrom(tempUDPShowControlController)
                If udpShowControlWasSending Then
                    Show.Instance.UDPController.Connection.StartSendingMessages()
                End If
            End If

            Dim psnStillLoading = xDoc...<psn>
            Dim tempPSNController As PosiStageNet.PSNController
            If psnStillLoading.Any Then
                ' Same first-element and copy pattern, targeting Show.Instance.PSNController.
                tempPSNController = PSNMapper.Load(psnStillLoading.First)
            End If
            If tempPSNController IsNot Nothing Then
                Dim psnWasSending = tempPSNController.Connection.IsSending
                tempPSNController.Connection.StopSendingMessages()
                Show.Instance.PSNController.CopyFrom(tempPSNController)
                If psnWasSending Then
                    Show.Instance.PSNController.Connection.StartSendingMessages()
                End If
            End If

            Dim oscStillLoading = xDoc...<osc>
            Dim tempOSCController As OpenSoundControl.OSCController
            If oscStillLoading.Any Then
                ' Same first-element and copy pattern, targeting Show.Instance.OSCController.
                tempOSCController = OSCMapper.Load(oscStillLoading.First)
            End If
            If tempOSCController IsNot Nothing Then
                Dim oscWasSending = tempOSCController.Connection.IsSending
                tempOSCController.Connection.StopSendingMessages()
                Show.Instance.OSCController.CopyFrom(tempOSCController)
                If oscWasSending Then
                    Show.Instance.OSCController.Connection.StartSendingMessages()
                End If
            End If

            Dim showstopperNetStillLoading = xDoc...<showstopperNet>
            If showstopperNetStillLoading.Any Then
                ' The created object is not stored; only its values are pushed into the show's
                ' existing ShowstopperNet.
                Dim showstopperNetConfig = ShowstopperMapper.Create(showstopperNetStillLoading.First, Nothing)
                Show.Instance.ShowstopperNet.LoadPersistentValues(showstopperNetConfig)
            End If

            Dim showstopperStillLoading = xDoc...<showstopper>
            If showstopperStillLoading.Any Then
                Dim showstopperAddressableConfig = AddressableEStopMapper.Create(showstopperStillLoading.First, Nothing)
                ' CType raises InvalidCastException if Create returns something that is not a
                ' Showstopper.
                Show.Instance.ChangeShowstopper(CType(showstopperAddressableConfig, Showstopper))
            End If

            Dim oscInputTriggerStillLoading = xDoc...<oscInputTrigger>
            If oscInputTriggerStillLoading.Any Then
                ' The result of Create is discarded.
                OSCInputTrigger.Create(oscInputTriggerStillLoading.First, Nothing)
                ' There is only one instance of OSC Input Trigger per show ... so there is nothing further necessary to do.
            End If

            ' Run settings loaders.
            For Each set_ In settings
                ' Settings loaders run after all show content is in place and receive the whole
                ' document; a Nothing list would throw at the For Each.
                set_.Load(xDoc)
            Next

            Dim modeStr = If(Me.IsSimulating, "Running in simulator", "Running live")
            ' Logs which mode this load used, chosen from IsSimulating alone.
            ActivityLog.LogInfo(Me, modeStr)

            ' Selection is taken from Cues, not the OldCues filled above, and is Nothing when that
            ' collection is empty.
            Show.Instance.CueSelectionManager.SelectedCue = Show.Instance.Cues.FirstOrDefault()

            ' Called after every mapper and settings loader has run, so changes made while loading
            ' are not left marked; RunOnlyMode and simulation state are assigned after this point.
            Show.Instance.ResetDirtyStatus()

            Show.Instance.RunOnlyMode = runOnlyMode
            Show.Instance.CueSelectionManager.IsSimulating = Me.IsSimulating
            Return Show.Instance
        End Function
    End Class
End Namespace
