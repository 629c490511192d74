' Writes a Show to XML in the version 2 layout. The output is a single "show" root holding the
' version, the stage dimensions and the run-only flag. Inside it follow one element per stagehand,
' cue, fx action and preset, then one fixed section per controller, then the caller's settings.
' The constructor builds a tree of data mappers, each owning its own sub-mappers. Save opens each
' element itself, hands the object to the matching mapper for its contents, and closes the element
' afterwards. Save ends by closing the writer and clearing the show's dirty flag, so one writer
' serves one save.
Option Explicit On
Option Strict On

Imports System.Xml
Imports System.Linq
Imports Zenletix.SpikemarkCore.Persistence.Common

Namespace Persistence.V2
Public Class Version2Saver
    Implements ISaver

#Region "Constructor"
    ''' <summary>
    ''' Wires every mapper before any Save call. Each property can be replaced afterwards to change
    ''' how that part of the show is written.
    ''' </summary>
    Public Sub New(ByVal s As Show)
        Show = s

        MotorMapper = New MotorDataMapper()
        MotorMapper.SpikeMapper = New SpikeDataMapper()
        MotorMapper.DriveMapper = New DriveDataMapper()
        FxMapper = New Common.FxDataMapper()
        MsgMapper = New Common.MessengerDataMapper()
        OSCStagehandMapper = New Common.OSCStagehandDataMapper()
        ModbusMapper = New Common.ModbusDataMapper()

        ' The group mapper gets its own motor, spike and drive mapper instances instead of sharing
        ' MotorMapper, so replacing MotorMapper later does not change how motors inside groups are
        ' written.
        MotorGroupMapper = New MotorGroupDataMapper()
        MotorGroupMapper.MotorMapper = New MotorDataMapper()
        MotorGroupMapper.MotorMapper.SpikeMapper = New SpikeDataMapper()
        MotorGroupMapper.MotorMapper.DriveMapper = New DriveDataMapper()

        ' The cue mapper owns one sub-mapper per movement kind. Group moves carry a separate motor
        ' move chain of their own, built the same way as the top-level one.
        OldCueMapper = New OldCueDataMapper()
        OldCueMapper.MotorMoveMapper = New MotorMoveDataMapper()
        OldCueMapper.MotorMoveMapper.AmpMapper = New AmpsDataMapper
        OldCueMapper.MotorMoveMapper.HzMapper = New HzDataMapper
        OldCueMapper.FxMoveMpaper = New FxMoveDataMapper
        OldCueMapper.MesgMoveMapper = New MessengerMoveDataMapper
        OldCueMapper.OSCMoveMapper = New OSCMessageMovementDataMapper
        OldCueMapper.ModbusMoveMapper = New ModbusMovementDataMapper
        OldCueMapper.GroupMoveMapper = New GroupMoveDataMapper()
        OldCueMapper.GroupMoveMapper.MotorMoveMapper = New MotorMoveDataMapper()
        OldCueMapper.GroupMoveMapper.MotorMoveMapper.AmpMapper = New AmpsDataMapper
        OldCueMapper.GroupMoveMapper.MotorMoveMapper.HzMapper = New HzDataMapper

        ' One sub-mapper for each link kind: completion, input, position and time.
        LinkMapper = New BaseCueLinkDataMapper()
        LinkMapper.CompletionLinkDataMapper = New CompletionLinkDataMapper
        LinkMapper.InputLinkDataMapper = New InputCueLinkDataMapper
        LinkMapper.PositionLinkDataMapper = New PositionCueLinkDataMapper
        LinkMapper.TimeLinkDataMapper = New TimeCueLinkDataMapper

        FxActionMapper = New FxBaseActionDataMapper()
        FxActionMapper.ActivateFxOutputMapper = New ActivateFxOutputDataMapper
        FxActionMapper.DeactivateStagehandMapper = New DisableStagehandDataMapper
        FxActionMapper.DisableFxOutputMapper = New DisableFxOutputDataMapper
        FxActionMapper.RunCueMapper = New RunCueDataMapper
        FxActionMapper.RunNextCueMapper = New RunNextCueDataMapper
        FxActionMapper.SoftStopMapper = New SoftStopDataMapper


        PresetMapper = New PresetDataMapper()
        WatchoutMapper = New Common.WatchoutDataMapper()
        UDPShowControlMapper = New Common.UDPShowControlDataMapper()
        PSNMapper = New Common.PSNDataMapper()
        OSCMapper = New Common.OSCDataMapper()
        ShowstopperMapper = New Common.ShowstoppernetDataMapper()
        ' Two distinct mappers sit behind similar names: ShowstopperMapper is a
        ' ShowstoppernetDataMapper typed only as IDataMapper, while this one is a
        ' ShowstopperDataMapper that also needs a node mapper.
        AddressableEStopMapper = New Common.ShowstopperDataMapper()
        AddressableEStopMapper.ShowstopperNodeMapper = New Common.ShowstopperNodeDataMapper()

        OSCInputTrigger = New Common.OSCInputDataMapper
    End Sub
#End Region

#Region "Properties"

    ''' <summary>
    ''' These properties implement IPersistentObjects, which is how the mapper set is exposed
    ''' through the saver.
    ''' </summary>
    Public Property MotorMapper As IMotorDataMapper Implements IPersistentObjects.MotorMapper
    Public Property FxMapper As IFxDataMapper Implements IPersistentObjects.FxMapper
    Public Property MsgMapper As IMessengerDataMapper Implements IPersistentObjects.MsgMapper
    Public Property OSCStagehandMapper As IOSCStagehandDataMapper Implements IPersistentObjects.OSCStagehandMapper
    Public Property ModbusMapper As IModbusDataMapper Implements IPersistentObjects.ModbusMapper
    Public Property Show As Show Implements ISaver.Show
    Public Property MotorGroupMapper As IMotorGroupDataMapper Implements IPersistentObjects.MotorGroupMapper
    Public Property OldCueMapper As IOldCueDataMapper Implements IPersistentObjects.OldCueMapper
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
#End Region



#Region "Public Methods"

    ''' <summary>
    ''' Every Save here is paired with a start and end element, so each mapper writes only the
    ''' inside of its element. The element order written here is the order a reader of this format
    ''' meets them.
    ''' </summary>
    Public Sub Save(writer As System.Xml.XmlWriter, settings As System.Collections.Generic.List(Of Common.ISettings)) Implements ISaver.Save
        writer.WriteStartElement("show")
        writer.WriteStartElement("version")
        ' Passed as a Double, so XmlWriter formats it through XmlConvert and the element text is
        ' 2, not 2.0.
        writer.WriteValue(2.0)
        writer.WriteEndElement()

        writer.WriteStartElement("stageWidth")
        writer.WriteValue(Show.Stage.StageWidth)
        writer.WriteEndElement()

        writer.WriteStartElement("stageDepth")
        writer.WriteValue(Show.Stage.StageDepth)
        writer.WriteEndElement()

        writer.WriteStartElement("stageHeight")
        writer.WriteValue(Show.Stage.StageHeight)
        writer.WriteEndElement()

        writer.WriteStartElement("runOnlyMode")
        writer.WriteValue(Show.RunOnlyMode)
        writer.WriteEndElement()

        ' ToList iterates a snapshot of the stagehands. MotorGroup is tested before Motor, so an
        ' object matching both types is written once, as motorGroup.
        For Each s In Show.Stagehands.ToList
            If TypeOf (s) Is MotorGroup Then
                writer.WriteStartElement("motorGroup")
                MotorGroupMapper.Save(writer, s)
            ElseIf TypeOf (s) Is Motor Then
                writer.WriteStartElement("motor")
                MotorMapper.Save(writer, s)
            ElseIf TypeOf (s) Is Fx Then
                writer.WriteStartElement("fx")
                FxMapper.Save(writer, s)
            ElseIf TypeOf (s) Is Messenger Then
                writer.WriteStartElement("messenger")
                MsgMapper.Save(writer, s)
            ElseIf TypeOf (s) Is OSCStagehand Then
                writer.WriteStartElement("oscStagehand")
                OSCStagehandMapper.Save(writer, s)
            ElseIf TypeOf (s) Is ModbusEffect Then
                writer.WriteStartElement("modbusEffect")
                ModbusMapper.Save(writer, s)
            End If
            writer.WriteEndElement()
        Next

        ' Cues come after all stagehands and keep their list order.
        For Each c In Show.OldCues.ToList
            writer.WriteStartElement("cue")
            OldCueMapper.Save(writer, c)
            writer.WriteEndElement()
        Next

        ' This query is lazy and runs over Show.Stagehands when the loop starts. Every Fx
        ' stagehand therefore appears twice in the file: once above as an fx element via FxMapper,
        ' and again here as fxaction via FxActionMapper.
        Dim fxs = From s In Show.Stagehands Where TypeOf (s) Is Fx
        For Each fx In fxs
            writer.WriteStartElement("fxaction")
            FxActionMapper.Save(writer, fx)
            writer.WriteEndElement()
        Next

        For Each p In Show.OldPresets.ToList
            writer.WriteStartElement("preset")
            PresetMapper.Save(writer, p)
            writer.WriteEndElement()
        Next

        ' The controller sections are written unconditionally, one element each, in a fixed order.
        writer.WriteStartElement("watchout")
        WatchoutMapper.Save(writer, Show.WatchoutController)
        writer.WriteEndElement()

        writer.WriteStartElement("udpShowControl")
        UDPShowControlMapper.Save(writer, Show.UDPController)
        writer.WriteEndElement()

        writer.WriteStartElement("psn")
        PSNMapper.Save(writer, Show.PSNController)
        writer.WriteEndElement()

        writer.WriteStartElement("osc")
        OSCMapper.Save(writer, Show.OSCController)
        writer.WriteEndElement()

        ' Two separate sections: showstopperNet comes from Show.ShowstopperNet and showstopper
        ' from Show.Showstopper.
        writer.WriteStartElement("showstopperNet")
        ShowstopperMapper.Save(writer, Show.ShowstopperNet)
        writer.WriteEndElement()

        writer.WriteStartElement("showstopper")
        AddressableEStopMapper.Save(writer, Show.Showstopper)
        writer.WriteEndElement()

        writer.WriteStartElement("oscInputTrigger")
        OSCInputTrigger.Save(writer, Show.OSCTrigger)
        writer.WriteEndElement()

        ' Each settings object writes its own content directly inside the show root, with no
        ' wrapping element added here. An empty list adds nothing, while Nothing makes the For
        ' Each throw.
        For Each s In settings
            s.Save(writer)
        Next

        ' Closes the show root. Close then flushes and closes the writer, so the caller's writer
        ' cannot be reused after Save.
        writer.WriteEndElement()
        writer.Close()
        ' Reached only when every write above succeeded. If any mapper throws, the dirty flag
        ' stays set.
        Show.IsDirty = False
    End Sub

#End Region


End Class
End Namespace
