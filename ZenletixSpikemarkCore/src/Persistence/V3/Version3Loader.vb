' Rebuilds the shared Show.Instance from a version 3 XML show document and returns that same
' instance. The constructor builds a fixed tree of element mappers, some with nested sub-mappers.
' Load clears the show and gives the show-aware mappers a reference to it. It then reads the
' document section by section: stage size, stagehands, playbacks, cues, fx actions, presets,
' output controllers, e-stop, OSC input and external settings. Dirty flags, cue selection,
' run-only mode and the show-load notification are handled only after all content is in place. The
' showstopper net values are applied last, after that notification.
Imports System.Xml.Linq
Imports Zenletix.SpikemarkCore.OpenSoundControl
Imports Zenletix.SpikemarkCore.PosiStageNet
Imports Zenletix.SpikemarkCore.ShowControlOutput
Imports Zenletix.SpikemarkCore.UDPShowControl
Imports ZENLETIX.Logging

Namespace Persistence.V3
    ''' <summary>
    ''' The mapper properties are public and settable, so a caller can swap any mapper after
    ''' construction and before calling Load.
    ''' </summary>
    Public Class Version3Loader
        Implements ILoader

      Public Sub New()

         MotorMapper = New Common.MotorDataMapper()
         MotorMapper.SpikeMapper = New Common.SpikeDataMapper()
         MotorMapper.DriveMapper = New Common.DriveDataMapper()
         MotorMapper.SceneryMapper = New SceneryDataMapper3
         FxMapper = New Common.FxDataMapper()
         MsgMapper = New Common.MessengerDataMapper()
         OSCStagehandMapper = new Common.OSCStagehandDataMapper()
         ModbusMapper = new Common.ModbusDataMapper()

         MotorGroupMapper = new Common.MotorGroupDataMapper()
         ' The motor group gets its own motor mapper with its own spike, drive and scenery
         ' mappers. These are separate instances from the MotorMapper chain above, so changing one
         ' chain leaves the other as it is.
         MotorGroupMapper.MotorMapper = New Common.MotorDataMapper()
         MotorGroupMapper.MotorMapper.SpikeMapper = New Common.SpikeDataMapper()
         MotorGroupMapper.MotorMapper.DriveMapper = New Common.DriveDataMapper()
         MotorGroupMapper.MotorMapper.SceneryMapper = New SceneryDataMapper3
         PlaybackDataMapper = New PlaybackDataMapper
         CueDataMapper = New CueDataMapper3

         ' Fx actions are read with the V2 mappers, with one sub-mapper for each kind of action.
         FxActionMapper = New V2.FxBaseActionDataMapper
         FxActionMapper.ActivateFxOutputMapper = New V2.ActivateFxOutputDataMapper
         FxActionMapper.DeactivateStagehandMapper = New V2.DisableStagehandDataMapper
         FxActionMapper.DisableFxOutputMapper = New V2.DisableFxOutputDataMapper
         FxActionMapper.SoftStopMapper = New V2.SoftStopDataMapper
         PresetMapper = New PresetDataMapper3
         WatchoutMapper = new Common.WatchoutDataMapper()
         UDPShowControlMapper = new Common.UDPShowControlDataMapper()
         PSNMapper = new Common.PSNDataMapper()
         OSCMapper = new Common.OSCDataMapper()
         ShowstopperMapper = new Common.ShowstoppernetDataMapper()
         ' AddressableEStopMapper reads the "showstopper" element, while ShowstopperMapper above
         ' reads "showstopperNet".
         AddressableEStopMapper = New Common.ShowstopperDataMapper
         AddressableEStopMapper.ShowstopperNodeMapper = New Common.ShowstopperNodeDataMapper
         OSCInputTrigger = New Common.OSCInputDataMapper

      End Sub
      Public Property MotorMapper As IMotorDataMapper Implements ILoader.MotorMapper
      Public Property FxMapper As IFxDataMapper Implements ILoader.FxMapper
      Public Property MsgMapper As IMessengerDataMapper Implements ILoader.MsgMapper
      Public Property OSCStagehandMapper As IOSCStagehandDataMapper Implements ILoader.OSCStagehandMapper
      Public Property ModbusMapper As IModbusDataMapper Implements ILoader.ModbusMapper
      Public Property MotorGroupMapper As IMotorGroupDataMapper Implements ILoader.MotorGroupMapper
      ''' <summary>
      ''' These two mappers are not part of ILoader, so only this class sets them up.
      ''' </summary>
      Public Property PlaybackDataMapper As IPlaybackDataMapper
      Public Property CueDataMapper As ICue3DataMapper


      ''' <summary>
      ''' OldCueMapper and LinkMapper are never assigned in the constructor and Load never reads
      ''' them.
      ''' </summary>
      <Obsolete("This is not used in V3")>
      Public Property OldCueMapper As IOldCueDataMapper Implements ILoader.OldCueMapper
      <Obsolete("This is not used in V3")>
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
      ''' <summary>
      ''' Load copies this flag onto each motor, fx, modbus effect and motor group, and onto the cue
      ''' selection manager. Messengers and OSC stagehands do not get it.
      ''' </summary>
      Public Property IsSimulating As Boolean Implements ILoader.IsSimulating

      ''' <summary>
      ''' settings and every mapper used below must be non-Nothing, since each is dereferenced
      ''' without a check.
      ''' </summary>
      Public Function Load(xDoc As XDocument, settings As List(Of ISettings)) As Show Implements ILoader.Load
         ' The current show is emptied before anything is parsed, so if parsing throws partway,
         ' the show is left partly filled.
         Show.Instance.ClearShow()
         ' Captured before anything is parsed; the file's value, when present, replaces it and is
         ' applied at the end. The mode stays off while the file is read.
         Dim runOnlyMode = Show.Instance.RunOnlyMode

         Show.Instance.RunOnlyMode = False
         ' These mappers get the show reference before any element is read. The stagehand mappers
         ' are not given one here.
         PlaybackDataMapper.Show = Show.Instance
         CueDataMapper.Show = Show.Instance
         FxActionMapper.Show = Show.Instance
         PresetMapper.Show = Show.Instance
         WatchoutMapper.Show = Show.Instance
         UDPShowControlMapper.Show = Show.Instance
         PSNMapper.Show = Show.Instance
         OSCMapper.Show = Show.Instance
         OSCInputTrigger.Show = Show.Instance

         ' Descendants searches at any depth, and the Value extension takes the first match. When
         ' the element is missing, Value yields Nothing and the outcome depends on XMLHelper.
         XMLHelper.ParseDouble(Show.Instance.Stage.StageDepth, xDoc.Descendants("stageDepth").Value)
         XMLHelper.ParseDouble(Show.Instance.Stage.StageWidth, xDoc.Descendants("stageWidth").Value)
         XMLHelper.ParseDouble(Show.Instance.Stage.StageHeight, xDoc.Descendants("stageHeight").Value)
         XMLHelper.ParseBoolean(runOnlyMode, xDoc.Descendants("runOnlyMode").Value)

         ' Stagehands are added in a fixed order: motors, fx, messengers, OSC stagehands, modbus
         ' effects and then motor groups. When a mapper returns Nothing, that element is skipped
         ' without notice.
         For Each xElement In xDoc.Descendants("motor")
            Dim newMotor As Motor = MotorMapper.Load(xElement)
            If newMotor IsNot Nothing Then
               newMotor.IsSimulating = IsSimulating
               Show.Instance.Stagehands.Add(newMotor)
            End If
         Next
         For Each xElement In xDoc.Descendants("fx")
            Dim newFx As Fx = FxMapper.Load(xElement)
            If newFx IsNot Nothing Then
               newFx.IsSimulating = IsSimulating
               Show.Instance.Stagehands.Add(newFx)
            End If
         Next
         For Each xElement In xDoc.Descendants("messenger")
            Dim newMessenger = MsgMapper.Load(xElement)
            If newMessenger IsNot Nothing _
            Then Show.Instance.Stagehands.Add(newMessenger)
         Next
         For Each xElement In xDoc.Descendants("oscStagehand")
            Dim newOSCStagehand = OSCStagehandMapper.Load(xElement)
            If newOSCStagehand IsNot Nothing _
            Then Show.Instance.Stagehands.Add(newOSCStagehand)
         Next
         For Each xElement In xDoc.Descendants("modbusEffect")
            Dim newModbus As ModbusEffect = ModbusMapper.Load(xElement)
            If newModbus IsNot Nothing Then
               newModbus.IsSimulating = IsSimulating
               Show.Instance.Stagehands.Add(newModbus)
            End If

         Next
         ' Because Descendants matches at every depth, a "motor" element nested anywhere in the
         ' document was already loaded by the motor loop above.
         For Each xElement In xDoc.Descendants("motorGroup")
            Dim newMotorGroup = MotorGroupMapper.Load(xElement)
            If newMotorGroup IsNot Nothing Then
               newMotorGroup.IsSimulating = IsSimulating
               Show.Instance.Stagehands.Add(newMotorGroup)
            End If
         Next
         For Each xElement In xDoc.Descendants("playback")
            Dim newPlayback = PlaybackDataMapper.Load(xElement)
            If newPlayback IsNot Nothing Then
               Show.Instance.Playbacks.Add(newPlayback)
            End If
         Next
         ' The cue result is used without a Nothing check, so CueDataMapper.Load is expected to
         ' return a cue for every element.
         For Each xElement In xDoc.Descendants("cue")

            Dim newCue = CueDataMapper.Load(xElement)
            ' InsertOrdered decides the cue's position, so the list order can differ from document
            ' order.
            Show.Instance.Cues.InsertOrdered(newCue)
            Dim stateTriggers = newCue.GetChildrenOfType(Of Triggers.StateTrigger)()
            For Each trig As Triggers.StateTrigger In stateTriggers
               ' Triggers are relinked right after their cue is inserted. At that point the show
               ' holds all stagehands and playbacks but only the cues read so far.
               trig.RelinkWatchGoable()
            Next
         Next
         ' Cleared once every cue is in, so the insertions just made do not count as unsaved
         ' changes.
         Show.Instance.Cues.IsDirty = False
         For Each xElement In xDoc.Descendants("fxaction")
            ' The return value is not kept here. Any result reaches the show through the mapper,
            ' which was given Show.Instance above.
            FxActionMapper.Load(xElement)
         Next
         For Each xElement In xDoc.Descendants("preset")
            Dim newPreset = PresetMapper.Load(xElement)
            If newPreset IsNot Nothing Then
               Show.Instance.Presets.Add(newPreset)
            End If
         Next
         ' Only the first "watchout" element is used. Its settings are copied into the show's
         ' existing controller, so anything already holding that controller keeps the same object.
         Dim watchoutControllerElement = xDoc.Descendants("watchout")
         Dim newWatchoutController As Global.Zenletix.SpikemarkCore.UDPShowControl.WatchoutController = Nothing
         If watchoutControllerElement.Any Then
            newWatchoutController = WatchoutMapper.Load(watchoutControllerElement.First)
         End If
         If newWatchoutController IsNot Nothing Then
            ' wasSending is read from the newly mapped controller, not from the one that was
            ' running before. For example, if the loaded connection reports that it is sending, it
            ' is stopped, copied, and then the show's connection is restarted.
            Dim wasSending As Boolean = newWatchoutController.Connection.IsSending
            newWatchoutController.Connection.StopSendingMessages()
            Show.Instance.WatchoutController.CopyFrom(newWatchoutController)
            If wasSending Then
               Show.Instance.WatchoutController.Connection.StartSendingMessages() ' if we were running before, start anew
            End If
         End If

         ' This follows the same stop, copy and restart pattern as the Watchout controller, for
         ' the first "udpShowControl" element.
         Dim udpControllerElement = xDoc.Descendants("udpShowControl")
         Dim newUdpController As Global.Zenletix.SpikemarkCore.UDPShowControl.UDPShowControlController = Nothing
         If udpControllerElement.Any Then
            newUdpController = UDPShowControlMapper.Load(udpControllerElement.First)
         End If
         If newUdpController IsNot Nothing Then
            Dim wasSending As Boolean = newUdpController.Connection.IsSending
            newUdpController.Connection.StopSendingMessages()
            Show.Instance.UDPController.CopyFrom(newUdpController)
            If wasSending Then
               Show.Instance.UDPController.Connection.StartSendingMessages() ' if we were running before, start anew
            End If
         End If

         ' This follows the same pattern for the first "psn" element.
         Dim psncontrollerElement = xDoc.Descendants("psn")
         Dim newPsnController As Global.Zenletix.SpikemarkCore.PosiStageNet.PSNController = Nothing
         If psncontrollerElement.Any Then
            newPsnController = PSNMapper.Load(psncontrollerElement.First)
         End If
         If newPsnController IsNot Nothing Then
            Dim wasSending As Boolean = newPsnController.Connection.IsSending
            newPsnController.Connection.StopSendingMessages()
            Show.Instance.PSNController.CopyFrom(newPsnController)
            If wasSending Then
               Show.Instance.PSNController.Connection.StartSendingMessages() ' if we were running before, start anew
            End If
         End If

         ' This follows the same pattern for the first "osc" element.
         Dim oscControllerElement = xDoc.Descendants("osc")
         Dim newOscController As Global.Zenletix.SpikemarkCore.OpenSoundControl.OSCController = Nothing
         If oscControllerElement.Any Then
            newOscController = OSCMapper.Load(oscControllerElement.First)
         End If
         If newOscController IsNot Nothing Then
            Dim wasSending As Boolean = newOscController.Connection.IsSending
            newOscController.Connection.StopSendingMessages()
            Show.Instance.OSCController.CopyFrom(newOscController)
            If wasSending Then
               Show.Instance.OSCController.Connection.StartSendingMessages() ' if we were running before, start anew
            End If
         End If

         Dim eStopElement = xDoc.Descendants("showstopper")
         If eStopElement.Any Then
            ' Unlike the controllers, the e-stop is replaced with a new object through
            ' ChangeShowstopper rather than copied in.
            Dim newShowstopper As Showstopper = AddressableEStopMapper.Create(eStopElement.First, Nothing)
            Show.Instance.ChangeShowstopper(newShowstopper)
         End If

         Dim oscInputTriggerElement = xDoc.Descendants("oscInputTrigger")
         If oscInputTriggerElement.Any Then
            ' The created object is not kept. Whatever it affects goes through the mapper, which
            ' was given Show.Instance above.
            OSCInputTrigger.Create(oscInputTriggerElement.First, Nothing)
         End If

         ' Each setting reads the whole document, in list order, after all show content has been
         ' loaded.
         For Each setting In settings
            setting.Load(xDoc)
         Next

         Dim runtext As String
         If IsSimulating Then
            runtext = "Running in simulator"
         Else
            runtext = "Running live"
         End If
         ActivityLog.LogInfo(Me, runtext)
         ' This selects the first cue in the ordered list. With no cues, FirstOrDefault gives
         ' Nothing and no cue is selected.
         Show.Instance.CueSelectionManager.SelectedCue =
            Show.Instance.Cues.FirstOrDefault()
         ' This resets the remaining dirty flags after every section has been added.
         Show.Instance.ResetDirtyStatus()
         ' This runs after runOnlyMode was parsed from the file, so the file's mode, or the mode
         ' captured before loading when the file has none, is the value left in place.
         Show.Instance.RunOnlyMode = runOnlyMode

         Show.Instance.CueSelectionManager.IsSimulating = IsSimulating
         ' OnShowLoad fires only after the selection, the dirty state, run-only mode and the
         ' simulation flag are all set.
         Show.Instance.OnShowLoad()

         ' The showstopper net is read after OnShowLoad, so its persistent values are applied
         ' after the load notification has run.
         Dim showstopperNetElement = xDoc.Descendants("showstopperNet")
         If showstopperNetElement.Any Then
            Dim showstopperConfiguration = ShowstopperMapper.Create(showstopperNetElement.First, Nothing)
            Show.Instance.ShowstopperNet.LoadPersistentValues(showstopperConfiguration)
         End If
         ' This returns the same singleton that was filled, not a new show.
         Return Show.Instance
      End Function
   End Class
End Namespace
