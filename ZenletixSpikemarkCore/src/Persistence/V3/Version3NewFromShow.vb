' Loads a version-3 show XML document into the shared Show singleton and returns it. The
' constructor builds a fixed tree of data mappers, some with their own sub-mappers. Load then
' clears the show, gives the Show instance to the mappers that need it, and reads stage size and
' run-only mode. It then adds stagehands, playbacks and fx actions, followed by the first
' showstopper net, the first addressable e-stop and the first OSC input trigger, and finally the
' caller's settings. It ends by resetting dirty status, reapplying run-only mode and raising the
' show-load step.
Imports System.Windows
Imports System.Xml.Linq
Imports ZENLETIX.Logging

Namespace Persistence.V3
    ''' <summary>
    ''' Every mapper is a public property, so a caller can swap any of them between construction and
    ''' Load.
    ''' </summary>
    Public Class Version3NewFromShow
        Implements ILoader

        Sub New()
            ' The motor mapper only works once its spike, drive and scenery sub-mappers are set.
            ' The scenery mapper is the V3 one, while the others come from the Common namespace.
            MotorMapper = New Global.Zenletix.SpikemarkCore.Persistence.Common.MotorDataMapper
            MotorMapper.SpikeMapper = New Global.Zenletix.SpikemarkCore.Persistence.Common.SpikeDataMapper
            MotorMapper.DriveMapper = New Global.Zenletix.SpikemarkCore.Persistence.Common.DriveDataMapper
            MotorMapper.SceneryMapper = New SceneryDataMapper3

            FxMapper = New Global.Zenletix.SpikemarkCore.Persistence.Common.FxDataMapper
            MsgMapper = New Global.Zenletix.SpikemarkCore.Persistence.Common.MessengerDataMapper
            OSCStagehandMapper = New Global.Zenletix.SpikemarkCore.Persistence.Common.OSCStagehandDataMapper
            ModbusMapper = New Global.Zenletix.SpikemarkCore.Persistence.Common.ModbusDataMapper

            ' Motor groups get their own motor mapper, separate from MotorMapper above but with
            ' the same sub-mapper types, so changing MotorMapper later does not affect how motors
            ' inside groups are mapped.
            MotorGroupMapper = New Global.Zenletix.SpikemarkCore.Persistence.Common.MotorGroupDataMapper
            MotorGroupMapper.MotorMapper = New Global.Zenletix.SpikemarkCore.Persistence.Common.MotorDataMapper
            MotorGroupMapper.MotorMapper.SpikeMapper = New Global.Zenletix.SpikemarkCore.Persistence.Common.SpikeDataMapper
            MotorGroupMapper.MotorMapper.DriveMapper = New Global.Zenletix.SpikemarkCore.Persistence.Common.DriveDataMapper
            MotorGroupMapper.MotorMapper.SceneryMapper = New SceneryDataMapper3

            PlaybackDataMapper = New PlaybackDataMapper()

            ' Fx actions and presets reuse V2 mappers. The fx action mapper needs all four
            ' sub-mappers set before Load calls it.
            FxActionMapper = New Global.Zenletix.SpikemarkCore.Persistence.V2.FxBaseActionDataMapper
            FxActionMapper.ActivateFxOutputMapper = New Global.Zenletix.SpikemarkCore.Persistence.V2.ActivateFxOutputDataMapper
            FxActionMapper.DeactivateStagehandMapper = New Global.Zenletix.SpikemarkCore.Persistence.V2.DisableStagehandDataMapper
            FxActionMapper.DisableFxOutputMapper = New Global.Zenletix.SpikemarkCore.Persistence.V2.DisableFxOutputDataMapper
            FxActionMapper.SoftStopMapper = New Global.Zenletix.SpikemarkCore.Persistence.V2.SoftStopDataMapper

            PresetMapper = New Global.Zenletix.SpikemarkCore.Persistence.V2.PresetDataMapper

            WatchoutMapper = New Global.Zenletix.SpikemarkCore.Persistence.Common.WatchoutDataMapper
            UDPShowControlMapper = New Global.Zenletix.SpikemarkCore.Persistence.Common.UDPShowControlDataMapper
            PSNMapper = New Global.Zenletix.SpikemarkCore.Persistence.Common.PSNDataMapper
            OSCMapper = New Global.Zenletix.SpikemarkCore.Persistence.Common.OSCDataMapper

            ShowstopperMapper = New Global.Zenletix.SpikemarkCore.Persistence.Common.ShowstoppernetDataMapper
            ' The addressable e-stop mapper needs its node sub-mapper before Create is called in
            ' Load.
            AddressableEStopMapper = New Global.Zenletix.SpikemarkCore.Persistence.Common.ShowstopperDataMapper
            AddressableEStopMapper.ShowstopperNodeMapper = New Global.Zenletix.SpikemarkCore.Persistence.Common.ShowstopperNodeDataMapper

            OSCInputTrigger = New Global.Zenletix.SpikemarkCore.Persistence.Common.OSCInputDataMapper
        End Sub

        Public Property MotorMapper As IMotorDataMapper Implements IPersistentObjects.MotorMapper
        Public Property FxMapper As IFxDataMapper Implements IPersistentObjects.FxMapper
        Public Property MsgMapper As IMessengerDataMapper Implements IPersistentObjects.MsgMapper
        Public Property OSCStagehandMapper As IOSCStagehandDataMapper Implements IPersistentObjects.OSCStagehandMapper
        Public Property ModbusMapper As IModbusDataMapper Implements IPersistentObjects.ModbusMapper

        ''' <summary>
        ''' Load copies this flag onto motors, fx, modbus effects, motor groups and the cue
        ''' selection manager. Messengers and OSC stagehands are not given it.
        ''' </summary>
        Public Property IsSimulating As Boolean Implements ILoader.IsSimulating
        Public Property MotorGroupMapper As IMotorGroupDataMapper Implements IPersistentObjects.MotorGroupMapper
        ''' <summary>
        ''' Unlike the other mappers, this property is not part of an interface, and Load reaches it
        ''' only through this class.
        ''' </summary>
        Public Property PlaybackDataMapper As IPlaybackDataMapper
        ''' <summary>
        ''' The constructor never assigns this or LinkMapper, so both stay Nothing unless a caller
        ''' sets them.
        ''' </summary>
        <Obsolete("This is not used in V3")>
        Public Property OldCueMapper As IOldCueDataMapper Implements IPersistentObjects.OldCueMapper
        <Obsolete("This is not used in V3")>
        Public Property LinkMapper As IBaseCueLinkDataMapper Implements IPersistentObjects.LinkMapper
        Public Property FxActionMapper As IFxBaseActionDataMapper Implements IPersistentObjects.FxActionMapper
        Public Property PresetMapper As IPresetDataMapper Implements IPersistentObjects.PresetMapper
        Public Property WatchoutMapper As IWatchoutDataMapper Implements IPersistentObjects.WatchoutMapper
        Public Property UDPShowControlMapper As IUDPShowControlDataMapper Implements IPersistentObjects.UDPShowControlMapper
        Public Property PSNMapper As IPSNDataMapper Implements IPersistentObjects.PSNMapper
        Public Property OSCMapper As IOSCDataMapper Implements IPersistentObjects.OSCMapper
        Public Property ShowstopperMapper As IDataMapper Implements IPersistentObjects.ShowstopperMapper
        Public Property AddressableEStopMapper As IShowstopperDataMapper Implements IPersistentObjects.AddressableEStopMapper
        Public Property OSCInputTrigger As IOSCInputDataMapper Implements IPersistentObjects.OSCInputTrigger

        Public Function Load(xDoc As XDocument, settings As List(Of ISettings)) As Show Implements ILoader.Load
            ' Clearing comes first so that everything added below goes into an emptied show.
            Show.Instance.ClearShow()

            'record runonly mode to (re)configure cue lists later
            Dim runOnlyMode As Boolean = Show.Instance.RunOnlyMode

            ' These mappers receive the show at the start of each Load, before any of them loads
            ' an element. FxActionMapper, PresetMapper and OSCInputTrigger appear to work through
            ' this reference, since Load ignores or never uses their results.
            PlaybackDataMapper.Show = Show.Instance
            FxActionMapper.Show = Show.Instance
            PresetMapper.Show = Show.Instance
            WatchoutMapper.Show = Show.Instance
            UDPShowControlMapper.Show = Show.Instance
            PSNMapper.Show = Show.Instance
            OSCMapper.Show = Show.Instance
            OSCInputTrigger.Show = Show.Instance

            With Show.Instance.Stage
                ' Descendants searches the whole document, and VB's Value on the sequence takes
                ' the first match. A missing element yields Nothing, so the result depends on how
                ' ParseDouble treats it.
                XMLHelper.ParseDouble(.StageDepth, xDoc.Descendants(XName.Get("stageDepth")).Value)
                XMLHelper.ParseDouble(.StageWidth, xDoc.Descendants(XName.Get("stageWidth")).Value)
                XMLHelper.ParseDouble(.StageHeight, xDoc.Descendants(XName.Get("stageHeight")).Value)
            End With

            With Show.Instance
                ' The parsed value is recorded here so that it is applied again at the end of
                ' Load.
                XMLHelper.ParseBoolean(.RunOnlyMode, xDoc.Descendants(XName.Get("runOnlyMode")).Value)
                ' This replaces the value captured before loading. The flag is set again at the
                ' end, after the rest of the load has run.
                runOnlyMode = .RunOnlyMode
            End With

            ' Elements are found at any depth, so a motor element nested inside another element is
            ' loaded here too. A Nothing result from the mapper is skipped silently.
            For Each motorElem As XElement In xDoc.Descendants(XName.Get("motor"))
                Dim newMotor As Motor = MotorMapper.Load(motorElem)
                If newMotor IsNot Nothing Then
                    newMotor.IsSimulating = IsSimulating
                    Show.Instance.Stagehands.Add(newMotor)
                End If
            Next
            For Each fxElem As XElement In xDoc.Descendants(XName.Get("fx"))
                Dim newFx As Fx = FxMapper.Load(fxElem)
                If newFx IsNot Nothing Then
                    newFx.IsSimulating = IsSimulating
                    Show.Instance.Stagehands.Add(newFx)
                End If
            Next
            ' Messengers are added without an IsSimulating value, unlike motors and fx.
            For Each messengerElem As XElement In xDoc.Descendants(XName.Get("messenger"))
                Dim newMessenger As Messenger = MsgMapper.Load(messengerElem)
                If newMessenger IsNot Nothing Then
                    Show.Instance.Stagehands.Add(newMessenger)
                End If
            Next

            For Each oscStagehandElem As XElement In xDoc.Descendants(XName.Get("oscStagehand"))
                Dim newOSCStagehand As OSCStagehand = OSCStagehandMapper.Load(oscStagehandElem)
                If newOSCStagehand IsNot Nothing Then
                    Show.Instance.Stagehands.Add(newOSCStagehand)
                End If
            Next

            For Each modbusEffectElem As XElement In xDoc.Descendants(XName.Get("modbusEffect"))
                Dim newModbusEffect As ModbusEffect = ModbusMapper.Load(modbusEffectElem)
                If newModbusEffect IsNot Nothing Then
                    newModbusEffect.IsSimulating = IsSimulating
                    Show.Instance.Stagehands.Add(newModbusEffect)
                End If
            Next

            ' Motor groups load after all single stagehands, so they are added to Stagehands later
            ' in the list.
            For Each motorGroupElem As XElement In xDoc.Descendants(XName.Get("motorGroup"))
                Dim newMotorGroup As MotorGroup = MotorGroupMapper.Load(motorGroupElem)
                If newMotorGroup IsNot Nothing Then
                    newMotorGroup.IsSimulating = IsSimulating
                    Show.Instance.Stagehands.Add(newMotorGroup)
                End If
            Next

            ' Playbacks go into Show.Playbacks, not Stagehands, and are loaded after every
            ' stagehand kind.
            For Each playbackElem As XElement In xDoc.Descendants(XName.Get("playback"))
                Dim p As Playback = PlaybackDataMapper.Load(playbackElem)
                If p IsNot Nothing Then
                    Show.Instance.Playbacks.Add(p)
                End If
            Next

            ' The return value, if any, is not used. Each fx action is handled entirely inside the
            ' mapper.
            For Each fxActionElem As XElement In xDoc.Descendants(XName.Get("fxaction"))
                FxActionMapper.Load(fxActionElem)
            Next


            ' Showstoppers
            Dim showstopperNetElems As IEnumerable(Of XElement) = xDoc.Descendants(XName.Get("showstopperNet"))
            ' Only the first showstopperNet element is read, and later ones are ignored. The
            ' parsed values go into the show's existing ShowstopperNet object rather than
            ' replacing it.
            If showstopperNetElems.Any Then
                Dim showstopperNet = ShowstopperMapper.Create(showstopperNetElems.First, Nothing)
                ' Note that LoadPersistentValues may attempt to connect.
                ' Connection in turn generates a warning that we must be offline if not successful.
                ' If you decrease the timeout for connections, the warning appears more quickly
                ' but the warning may appear even if successful in reconnecting to the showstopper net
                Show.Instance.ShowstopperNet.LoadPersistentValues(showstopperNet)
            End If

            ' AEStop
            ' Load first one as current one.
            Dim aestopElems As IEnumerable(Of XElement) = xDoc.Descendants(XName.Get("showstopper"))
            If aestopElems.Any Then
                ' Only the first showstopper element is read. ChangeShowstopper replaces the
                ' show's current e-stop with it.
                Dim aestop = AddressableEStopMapper.Create(aestopElems.First, Nothing)
                Show.Instance.ChangeShowstopper(aestop)
            End If

            'OSC Input Trigger
            Dim oscInputElems As IEnumerable(Of XElement) = xDoc.Descendants(XName.Get("oscInputTrigger"))
            If oscInputElems.Any Then
                ' Only the first element is used, and the result of Create is discarded.
                OSCInputTrigger.Create(oscInputElems.First, Nothing)
            End If

            ' Settings read from the full document after all show objects exist. The settings list
            ' must not be Nothing, or the loop fails.
            For Each Setting As ISettings In settings
                Setting.Load(xDoc)
            Next Setting

            'NOW DO ANY CLEANUP ON LOAD

            If IsSimulating Then
                ' The log entry records which mode this Load applied to the loaded objects.
                ActivityLog.LogInfo(Me, "Running in simulator")
            Else
                ActivityLog.LogInfo(Me, "Running live")
            End If

            'set initial selection in cue list
            Show.Instance.CueSelectionManager.SelectedCue = Show.Instance.Cues.FirstOrDefault

            ' Dirty status is reset only after every object has been added, so loading alone does
            ' not leave the show marked as changed. Run-only mode is reapplied after that reset.
            Show.Instance.ResetDirtyStatus()
            Show.Instance.RunOnlyMode = runOnlyMode 'This should restore correct cue lists based on value already loaded for runonlymode
            ' The cue selection manager gets the same simulation flag as the loaded stagehands.
            Show.Instance.CueSelectionManager.IsSimulating = Me.IsSimulating

            ' This method should not change value any change flags.
            Show.Instance.OnShowLoad()

            ' The returned object is the same singleton the mappers were given, not a new Show, so
            ' earlier references see the loaded content.
            Return Show.Instance
        End Function
    End Class

End Namespace
