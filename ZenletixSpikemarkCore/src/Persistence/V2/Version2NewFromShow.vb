' Rebuilds the shared Show singleton from a version-2 XML show document. The constructor wires up
' a tree of data mappers, and Load then drives them in a fixed order. It clears the show, gives
' the cue, link, action, preset, network and OSC input mappers the singleton, and reads the stage
' size and run-only flag. It then loads each kind of stagehand, then fx actions, then the first
' showstopper network, addressable e-stop and OSC input trigger elements. Finally each settings
' object reads the same document, the first cue is selected, run-only mode and simulation are
' applied, OnShowLoad runs and the singleton is returned.
Imports Zenletix.SpikemarkCore.Persistence.Common
Imports ZENLETIX.Logging

Namespace Persistence.V2
''' <summary>
''' Only ILoader is listed, so the IPersistentObjects members that the mapper properties implement
''' must come to this class through ILoader.
''' </summary>
Public Class Version2NewFromShow
    Implements ILoader

    Public Property MotorMapper As Persistence.IMotorDataMapper Implements IPersistentObjects.MotorMapper
    Public Property FxMapper As Persistence.IFxDataMapper Implements IPersistentObjects.FxMapper
    Public Property MsgMapper As Persistence.IMessengerDataMapper Implements IPersistentObjects.MsgMapper
    Public Property OSCStagehandMapper As Persistence.IOSCStagehandDataMapper Implements IPersistentObjects.OSCStagehandMapper
    Public Property ModbusMapper As Persistence.IModbusDataMapper Implements IPersistentObjects.ModbusMapper
    ''' <summary>
    ''' Set this before calling Load. Load copies it onto motors, fx, Modbus effects, motor groups
    ''' and the cue selection manager. Messengers and OSC stagehands are added without it.
    ''' </summary>
    Public Property IsSimulating As Boolean Implements ILoader.IsSimulating
    Public Property MotorGroupMapper As Persistence.IMotorGroupDataMapper Implements IPersistentObjects.MotorGroupMapper
    Public Property OldCueMapper As Persistence.IOldCueDataMapper Implements IPersistentObjects.OldCueMapper
    Public Property LinkMapper As Persistence.IBaseCueLinkDataMapper Implements IPersistentObjects.LinkMapper
    Public Property FxActionMapper As Persistence.IFxBaseActionDataMapper Implements IPersistentObjects.FxActionMapper
    Public Property PresetMapper As Persistence.IPresetDataMapper Implements IPersistentObjects.PresetMapper
    Public Property WatchoutMapper As Persistence.IWatchoutDataMapper Implements IPersistentObjects.WatchoutMapper
    Public Property UDPShowControlMapper As Persistence.IUDPShowControlDataMapper Implements IPersistentObjects.UDPShowControlMapper
    Public Property PSNMapper As Persistence.IPSNDataMapper Implements IPersistentObjects.PSNMapper
    Public Property OSCMapper As Persistence.IOSCDataMapper Implements IPersistentObjects.OSCMapper
    ''' <summary>
    ''' Typed only as the general IDataMapper and used through Create. Load hands its result to the
    ''' existing ShowstopperNet instead of adding it to the show.
    ''' </summary>
    Public Property ShowstopperMapper As Persistence.IDataMapper Implements IPersistentObjects.ShowstopperMapper
    Public Property AddressableEStopMapper As Persistence.IShowstopperDataMapper Implements IPersistentObjects.AddressableEStopMapper
    Public Property OSCInputTrigger As Persistence.IOSCInputDataMapper Implements IPersistentObjects.OSCInputTrigger

    ''' <summary>
    ''' Each mapper gets its own child mappers. The motor group mapper receives a separate
    ''' MotorDataMapper with its own spike and drive mappers rather than sharing MotorMapper.
    ''' </summary>
    Public Sub New()
        MotorMapper = New Persistence.Common.MotorDataMapper()
        MotorMapper.SpikeMapper = New Persistence.Common.SpikeDataMapper()
        MotorMapper.DriveMapper = New Persistence.Common.DriveDataMapper()

        FxMapper = New Persistence.Common.FxDataMapper()

        MsgMapper = New Persistence.Common.MessengerDataMapper()
        OSCStagehandMapper = New Persistence.Common.OSCStagehandDataMapper()
        ModbusMapper = New Persistence.Common.ModbusDataMapper()

        MotorGroupMapper = New Persistence.Common.MotorGroupDataMapper()
        MotorGroupMapper.MotorMapper = New Persistence.Common.MotorDataMapper()
        MotorGroupMapper.MotorMapper.SpikeMapper = New Persistence.Common.SpikeDataMapper()
        MotorGroupMapper.MotorMapper.DriveMapper = New Persistence.Common.DriveDataMapper()

        ' Group moves get their own MotorMoveDataMapper, with its own amp and Hz mappers, distinct
        ' from the one used for plain motor moves.
        OldCueMapper = New OldCueDataMapper()
        OldCueMapper.MotorMoveMapper = New MotorMoveDataMapper()
        OldCueMapper.MotorMoveMapper.AmpMapper = New AmpsDataMapper()
        OldCueMapper.MotorMoveMapper.HzMapper = New HzDataMapper()
        OldCueMapper.FxMoveMpaper = New FxMoveDataMapper()
        OldCueMapper.MesgMoveMapper = New MessengerMoveDataMapper()
        OldCueMapper.OSCMoveMapper = New OSCMessageMovementDataMapper()
        OldCueMapper.ModbusMoveMapper = New ModbusMovementDataMapper()
        OldCueMapper.GroupMoveMapper = New GroupMoveDataMapper()
        OldCueMapper.GroupMoveMapper.MotorMoveMapper = New MotorMoveDataMapper()
        OldCueMapper.GroupMoveMapper.MotorMoveMapper.AmpMapper = New AmpsDataMapper()
        OldCueMapper.GroupMoveMapper.MotorMoveMapper.HzMapper = New HzDataMapper()

        LinkMapper = New BaseCueLinkDataMapper()
        LinkMapper.CompletionLinkDataMapper = New CompletionLinkDataMapper()
        LinkMapper.InputLinkDataMapper = New InputCueLinkDataMapper()
        LinkMapper.PositionLinkDataMapper = New PositionCueLinkDataMapper()
        LinkMapper.TimeLinkDataMapper = New TimeCueLinkDataMapper()

        FxActionMapper = New FxBaseActionDataMapper()
        FxActionMapper.ActivateFxOutputMapper = New ActivateFxOutputDataMapper()
        FxActionMapper.DeactivateStagehandMapper = New DisableStagehandDataMapper()
        FxActionMapper.DisableFxOutputMapper = New DisableFxOutputDataMapper()
        FxActionMapper.RunCueMapper = New RunCueDataMapper()
        FxActionMapper.RunNextCueMapper = New RunNextCueDataMapper()
        FxActionMapper.SoftStopMapper = New SoftStopDataMapper()

        PresetMapper = New PresetDataMapper()

        WatchoutMapper = New Persistence.Common.WatchoutDataMapper()

        UDPShowControlMapper = New Persistence.Common.UDPShowControlDataMapper()

        PSNMapper = New Persistence.Common.PSNDataMapper()

        OSCMapper = New Persistence.Common.OSCDataMapper()

        ShowstopperMapper = New Persistence.Common.ShowstoppernetDataMapper()
        AddressableEStopMapper = New Persistence.Common.ShowstopperDataMapper()
        AddressableEStopMapper.ShowstopperNodeMapper = New Persistence.Common.ShowstopperNodeDataMapper()

        OSCInputTrigger = New Persistence.Common.OSCInputDataMapper()
    End Sub
    ''' <summary>
    ''' Clears the singleton first, so everything loaded lands on an empty show, and returns that
    ''' same singleton rather than a new object.
    ''' </summary>
    Public Function Load(xDoc As XDocument, settings As List(Of ISettings)) As Show Implements ILoader.Load
        Show.Instance.ClearShow()
        ' Captured after ClearShow; the file's runOnlyMode is parsed into this value below and
        ' applied to the show once everything has loaded.
        Dim runOnlyMode As Boolean = Show.Instance.RunOnlyMode
        ' These assignments come after ClearShow so that the mappers work against the cleared
        ' instance. The motor, fx, messenger, OSC stagehand, Modbus and group mappers are not
        ' given the show here.
        OldCueMapper.Show = Show.Instance
        LinkMapper.Show = Show.Instance
        FxActionMapper.Show = Show.Instance
        PresetMapper.Show = Show.Instance
        WatchoutMapper.Show = Show.Instance
        UDPShowControlMapper.Show = Show.Instance
        PSNMapper.Show = Show.Instance
        OSCMapper.Show = Show.Instance
        OSCInputTrigger.Show = Show.Instance

        ' Descendants searches the whole tree and .Value takes the first match in document order.
        ' When the element is absent, Nothing is passed to XMLHelper.
        XMLHelper.ParseDouble(Show.Instance.Stage.StageDepth, xDoc.Descendants(XName.Get("stageDepth", "")).Value)
        XMLHelper.ParseDouble(Show.Instance.Stage.StageWidth, xDoc.Descendants(XName.Get("stageWidth", "")).Value)
        XMLHelper.ParseDouble(Show.Instance.Stage.StageHeight, xDoc.Descendants(XName.Get("stageHeight", "")).Value)
        XMLHelper.ParseBoolean(runOnlyMode, xDoc.Descendants(XName.Get("runOnlyMode", "")).Value)

        ' Descendants matches motor elements at any depth, not only direct children of the root.
        Dim motors = xDoc.Descendants(XName.Get("motor", ""))
        For Each item In motors
            Dim loadedMotor = MotorMapper.Load(item)
            ' A mapper returning Nothing skips that element silently; the same pattern is used for
            ' every stagehand kind below.
            If (loadedMotor Is Nothing) Then Continue For
            loadedMotor.IsSimulating = IsSimulating
            Show.Instance.Stagehands.Add(loadedMotor)
        Next

        Dim fxElements = xDoc.Descendants(XName.Get("fx", ""))
        For Each item In fxElements
            Dim fxClass = FxMapper.Load(item)
            If (fxClass Is Nothing) Then Continue For
            fxClass.IsSimulating = IsSimulating
            Show.Instance.Stagehands.Add(fxClass)
        Next

        Dim msns = xDoc.Descendants(XName.Get("messenger", ""))
        For Each item In msns
            Dim msn = MsgMapper.Load(item)
            If (msn Is Nothing) Then Continue For
            Show.Instance.Stagehands.Add(msn)
        Next

        Dim oscStagehands = xDoc.Descendants(XName.Get("oscStagehand", ""))
        For Each item In oscStagehands
            Dim loadedOsc = OSCStagehandMapper.Load(item)
            If (loadedOsc Is Nothing) Then Continue For
            Show.Instance.Stagehands.Add(loadedOsc)
        Next

        Dim modbusEffects = xDoc.Descendants(XName.Get("modbusEffect", ""))
        For Each item In modbusEffects
            Dim loadedModbus = ModbusMapper.Load(item)
            If (loadedModbus Is Nothing) Then Continue For
            loadedModbus.IsSimulating = IsSimulating
            Show.Instance.Stagehands.Add(loadedModbus)
        Next

        ' Motor groups are loaded after every single-device stagehand has been added to
        ' Stagehands.
        Dim motorGroups = xDoc.Descendants(XName.Get("motorGroup", ""))
        For Each item In motorGroups
            Dim loadedGroup = MotorGroupMapper.Load(item)
            If (loadedGroup Is Nothing) Then Continue For
            loadedGroup.IsSimulating = IsSimulating
            Show.Instance.Stagehands.Add(loadedGroup)
        Next

        Dim buttonActions = xDoc.Descendants(XName.Get("fxaction", ""))
        For Each item In buttonActions
            ' Whatever Load returns is not used here; the action mapper was given the show above.
            FxActionMapper.Load(item)
        Next

        Dim sns = xDoc.Descendants(XName.Get("showstopperNet", ""))
        If sns.Any() Then
            ' Only the first showstopperNet element is read. Its values are copied into the
            ' existing ShowstopperNet object via LoadPersistentValues, so that object is kept
            ' rather than replaced.
            Dim sn = ShowstopperMapper.Create(sns.First(), Nothing)
            Show.Instance.ShowstopperNet.LoadPersistentValues(sn)
        End If
        Dim aes = xDoc.Descendants(XName.Get("showstopper", ""))
        If aes.Any Then
            ' Unlike the network, the addressable e-stop object is swapped in whole through
            ' ChangeShowstopper.
            Dim es As Showstopper = AddressableEStopMapper.Create(aes.First(), Nothing)
            Show.Instance.ChangeShowstopper(es)
        End If

        Dim oscInputs = xDoc.Descendants(XName.Get("oscInputTrigger", ""))
        If oscInputs.Any Then
            ' add all of the values to the "global" osc input trigger singleton.
            OSCInputTrigger.Create(oscInputs.First(), Nothing)
        End If

        ' Now we're done building the objects; hook everything up
        For Each item In settings
            ' Settings objects run in list order and each reads the full document. An empty list
            ' just skips this step.
            item.Load(xDoc)
        Next

        Dim traceMsg = If(IsSimulating, "Running in simulator", "Running live")
        ActivityLog.LogInfo(Me, traceMsg)

        ' FirstOrDefault leaves SelectedCue as Nothing when the show has no cues.
        Show.Instance.CueSelectionManager.SelectedCue = Show.Instance.Cues.FirstOrDefault()
        ' Comes after every object has been added. RunOnlyMode, the simulation flag and OnShowLoad
        ' follow it.
        Show.Instance.ResetDirtyStatus()

        ' This needs to be after all stagehands/cues have been loaded
        Show.Instance.RunOnlyMode = runOnlyMode

        Show.Instance.CueSelectionManager.IsSimulating = IsSimulating
        ' Raised last, once stagehands, cues, settings, run-only mode and the simulation flag are
        ' all in place.
        Show.Instance.OnShowLoad()


        Return Show.Instance
    End Function
End Class
End Namespace
