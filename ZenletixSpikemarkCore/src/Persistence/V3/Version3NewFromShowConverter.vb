' Builds a show from an XML document, writing everything into the shared Show.Instance, so loading
' replaces whatever show was open. The constructor wires a tree of data mappers, and Load walks
' the document's elements through them. Load reads stage size and run mode, then the stagehands by
' kind, then fx actions, showstoppers, the OSC input trigger and the caller's settings. It ends by
' selecting a cue, clearing the dirty state, restoring the run mode and raising the show-load
' event. Every step mutates the one singleton, so the order of those steps is part of the result.
Imports Zenletix.SpikemarkCore.Persistence.Common
Imports Zenletix.SpikemarkCore.Persistence.V2
Imports System.Xml.Linq
Imports ZENLETIX.Logging
Namespace Persistence.V3
    ''' <summary>
    ''' Serves as an ILoader; its mapper properties are the IPersistentObjects members that Load
    ''' drives.
    ''' </summary>
    Public Class Version3NewFromShowConverter
        Implements ILoader

        ''' <summary>
        ''' Each mapper gets fresh sub-mappers. The motor group mapper gets its own MotorDataMapper
        ''' chain rather than sharing the top-level MotorMapper, so changing one chain does not
        ''' change the other.
        ''' </summary>
        Public Sub New()
            MotorMapper = New MotorDataMapper
            MotorMapper.SpikeMapper = New SpikeDataMapper
            MotorMapper.DriveMapper = New DriveDataMapper
            MotorMapper.SceneryMapper = New Persistence.SceneryDataConversionMapper()
            FxMapper = New FxDataMapper
            MsgMapper = New MessengerDataMapper
            OSCStagehandMapper = New OSCStagehandDataMapper
            ModbusMapper = New ModbusDataMapper
            MotorGroupMapper = New MotorGroupDataMapper
            MotorGroupMapper.MotorMapper = New MotorDataMapper
            MotorGroupMapper.MotorMapper.SpikeMapper = New SpikeDataMapper
            MotorGroupMapper.MotorMapper.DriveMapper = New DriveDataMapper
            MotorGroupMapper.MotorMapper.SceneryMapper = New Persistence.SceneryDataConversionMapper()
            OldCueMapper = New OldCueDataMapper
            OldCueMapper.MotorMoveMapper = New MotorMoveDataMapper
            OldCueMapper.MotorMoveMapper.AmpMapper = New AmpsDataMapper
            OldCueMapper.MotorMoveMapper.HzMapper = New HzDataMapper
            OldCueMapper.FxMoveMpaper = New FxMoveDataMapper
            OldCueMapper.MesgMoveMapper = New MessengerMoveDataMapper
            OldCueMapper.OSCMoveMapper = New OSCMessageMovementDataMapper
            OldCueMapper.ModbusMoveMapper = New ModbusMovementDataMapper
            OldCueMapper.GroupMoveMapper = New GroupMoveDataMapper
            OldCueMapper.GroupMoveMapper.MotorMoveMapper = New MotorMoveDataMapper
            OldCueMapper.GroupMoveMapper.MotorMoveMapper.AmpMapper = New AmpsDataMapper
            OldCueMapper.GroupMoveMapper.MotorMoveMapper.HzMapper = New HzDataMapper
            LinkMapper = New BaseCueLinkDataMapper
            LinkMapper.CompletionLinkDataMapper = New CompletionLinkDataMapper
            LinkMapper.InputLinkDataMapper = New InputCueLinkDataMapper
            LinkMapper.PositionLinkDataMapper = New PositionCueLinkDataMapper
            LinkMapper.TimeLinkDataMapper = New TimeCueLinkDataMapper
            FxActionMapper = New Persistence.V2.FxBaseActionDataMapper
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
            ShowstopperMapper = New Persistence.Common.ShowstoppernetDataMapper
            AddressableEStopMapper = New ShowstopperDataMapper
            AddressableEStopMapper.ShowstopperNodeMapper = New ShowstopperNodeDataMapper
            OSCInputTrigger = New OSCInputDataMapper
        End Sub

        Public Property MotorMapper As IMotorDataMapper Implements IPersistentObjects.MotorMapper
        Public Property FxMapper As IFxDataMapper Implements IPersistentObjects.FxMapper
        Public Property MsgMapper As IMessengerDataMapper Implements IPersistentObjects.MsgMapper
        Public Property OSCStagehandMapper As IOSCStagehandDataMapper Implements IPersistentObjects.OSCStagehandMapper
        Public Property ModbusMapper As IModbusDataMapper Implements IPersistentObjects.ModbusMapper
        ''' <summary>
        ''' Copied onto loaded motors, fx, modbus effects, motor groups and the cue selection
        ''' manager. Messengers and OSC stagehands do not receive it.
        ''' </summary>
        Public Property IsSimulating As Boolean Implements ILoader.IsSimulating
        Public Property MotorGroupMapper As IMotorGroupDataMapper Implements IPersistentObjects.MotorGroupMapper
        Public Property PlaybackDataMapper As IPlaybackDataMapper
        Public Property OldCueMapper As IOldCueDataMapper Implements IPersistentObjects.OldCueMapper
        Public Property LinkMapper As Persistence.IBaseCueLinkDataMapper Implements IPersistentObjects.LinkMapper
        Public Property FxActionMapper As Persistence.IFxBaseActionDataMapper Implements IPersistentObjects.FxActionMapper
        Public Property PresetMapper As IPresetDataMapper Implements IPersistentObjects.PresetMapper
        Public Property WatchoutMapper As IWatchoutDataMapper Implements IPersistentObjects.WatchoutMapper
        Public Property UDPShowControlMapper As IUDPShowControlDataMapper Implements IPersistentObjects.UDPShowControlMapper
        Public Property PSNMapper As IPSNDataMapper Implements IPersistentObjects.PSNMapper
        Public Property OSCMapper As IOSCDataMapper Implements IPersistentObjects.OSCMapper
        Public Property ShowstopperMapper As Persistence.IDataMapper Implements IPersistentObjects.ShowstopperMapper
        Public Property AddressableEStopMapper As IShowstopperDataMapper Implements IPersistentObjects.AddressableEStopMapper
        Public Property OSCInputTrigger As IOSCInputDataMapper Implements IPersistentObjects.OSCInputTrigger
        ''' <summary>
        ''' The settings list is iterated directly, so passing Nothing throws a
        ''' NullReferenceException once the show objects are already loaded. An empty list simply
        ''' loads no settings.
        ''' </summary>
        Public Function Load(xDoc As XDocument, settings As List(Of ISettings)) As Show Implements ILoader.Load
            ' The current show is cleared and given a playback before any element is read.
            ' Everything below adds to this emptied singleton.
            Show.Instance.ClearShow()
            Show.Instance.PlaybackManager.AddPlayback()
            ' The run mode in effect before the load is kept here; the runOnlyMode read from the
            ' file replaces it and is put back at the end.
            Dim runMode As Boolean = Show.Instance.RunOnlyMode
            ' Only these mappers receive the show reference. The stagehand mappers used below do
            ' not get one here.
            OldCueMapper.Show = Show.Instance
            LinkMapper.Show = Show.Instance
            FxActionMapper.Show = Show.Instance
            PresetMapper.Show = Show.Instance
            WatchoutMapper.Show = Show.Instance
            UDPShowControlMapper.Show = Show.Instance
            PSNMapper.Show = Show.Instance
            OSCMapper.Show = Show.Instance
            OSCInputTrigger.Show = Show.Instance

            With Show.Instance.Stage
                ' The descendant axis with Value gives the text of the first matching element
                ' anywhere in the document, or Nothing when none exists. What happens to the stage
                ' value in that case is left to XMLHelper.
                XMLHelper.ParseDouble(.StageDepth, xDoc...<stageDepth>.Value)
                XMLHelper.ParseDouble(.StageWidth, xDoc...<stageWidth>.Value)
                XMLHelper.ParseDouble(.StageHeight, xDoc...<stageHeight>.Value)
            End With
            With Show.Instance
                ' runMode is overwritten right after parsing, so the value captured above only
                ' survives if the parse leaves RunOnlyMode untouched.
                XMLHelper.ParseBoolean(.RunOnlyMode, xDoc...<runOnlyMode>.Value)
                runMode = .RunOnlyMode
            End With
            ' Each kind is loaded in its own loop, so Stagehands ends up grouped as motors, fx,
            ' messengers, OSC stagehands, modbus effects, then groups, whatever the order in the
            ' file. A mapper returning Nothing means that element is skipped without error.
            For Each element In xDoc...<motor>
                Dim motor = MotorMapper.Load(element)
                If motor IsNot Nothing Then
                    motor.IsSimulating = IsSimulating
                    Show.Instance.Stagehands.Add(motor)
                End If
            Next
            For Each element In xDoc...<fx>
                Dim fx = FxMapper.Load(element)
                If fx IsNot Nothing Then
                    fx.IsSimulating = IsSimulating
                    Show.Instance.Stagehands.Add(fx)
                End If
            Next
            For Each element In xDoc...<messenger>
                Dim msg = MsgMapper.Load(element)
                If msg IsNot Nothing Then
                    Show.Instance.Stagehands.Add(msg)
                End If
            Next
            For Each element In xDoc...<oscStagehand>
                Dim osc = OSCStagehandMapper.Load(element)
                If osc IsNot Nothing Then
                    Show.Instance.Stagehands.Add(osc)
                End If
            Next
            For Each element In xDoc...<modbusEffect>
                Dim modbus = ModbusMapper.Load(element)
                If modbus IsNot Nothing Then
                    modbus.IsSimulating = IsSimulating
                    Show.Instance.Stagehands.Add(modbus)
                End If
            Next
            For Each element In xDoc...<motorGroup>
                Dim Group = MotorGroupMapper.Load(element)
                If Group IsNot Nothing Then
                    Group.IsSimulating = IsSimulating
                    Show.Instance.Stagehands.Add(Group)
                End If
            Next
            ' The return value is discarded, so any effect of an fx action must come through the
            ' mapper itself, which was given the show above.
            For Each element In xDoc...<fxaction>
                FxActionMapper.Load(element)
            Next
            ' Only the first showstopperNet element is used; any further ones are ignored.
            Dim stoppers = xDoc...<showstopperNet>
            If stoppers.Any Then
                Dim stopper = ShowstopperMapper.Create(stoppers.First(), Nothing)
                Show.Instance.ShowstopperNet.LoadPersistentValues(stopper)
            End If
            ' The XML axis matches names exactly, so a showstopperNet element is not picked up by
            ' this showstopper query. The first match replaces the show's showstopper through
            ' ChangeShowstopper.
            Dim showstoppers = xDoc...<showstopper>
            If showstoppers.Any Then
                Dim stopper = AddressableEStopMapper.Create(showstoppers.First(), Nothing)
                Show.Instance.ChangeShowstopper(stopper)
            End If
            Dim oscInputTriggerExists = xDoc.Descendants("oscInputTrigger").Any
            ' Only the first oscInputTrigger element is read, into the show's own trigger.
            If oscInputTriggerExists Then OSCInputTrigger.Create(xDoc...<oscInputTrigger>.First(), Nothing)
            ' Settings run after all show objects exist, and each receives the whole document to
            ' read its own part.
            For Each setting In settings
                setting.Load(xDoc)
            Next
            ' Logs whether the show was loaded for the simulator or for live running.
            Dim strRunState = If(IsSimulating, "Running in simulator", "Running live")
            ActivityLog.LogInfo(Me, strRunState)
            ' Selects the first cue, or Nothing when the show has no cues.
            Show.Instance.CueSelectionManager.SelectedCue = Show.Instance.Cues.FirstOrDefault
            ' Dirty status is reset after all the loading mutations, so a freshly loaded show does
            ' not report unsaved changes.
            Show.Instance.ResetDirtyStatus()
            ' Puts back the file's mode, or the mode captured before loading when the file has none.
            Show.Instance.RunOnlyMode = runMode
            ' The cue selection manager takes the same simulation flag as the loaded stagehands.
            Show.Instance.CueSelectionManager.IsSimulating = IsSimulating
            ' Raised last, after selection, dirty state and run mode are final, so handlers see
            ' the show in its loaded state.
            Show.Instance.OnShowLoad()
            ' The singleton itself is returned, so the caller's reference and Show.Instance are
            ' the same object.
            Return Show.Instance
        End Function

    End Class
End Namespace
