' Writes a whole show to XML as one show element in the version 3 layout. The constructor builds a
' fixed set of data mappers, each exposed through a property. Save then walks the show in a set
' order: stagehands, playbacks, cues, fx actions, presets, the controller sections and finally the
' passed settings. For each record, this class writes the wrapping element and the mapper writes
' what goes inside it. Save also closes the writer and clears the dirty flags on cues, presets and
' the show, so one writer serves exactly one Save call.
Imports System.Xml
Imports Zenletix.Pidgin.Cart
Imports Zenletix.SpikemarkCore.Persistence
Imports Zenletix.SpikemarkCore.Persistence.Common
Imports Zenletix.SpikemarkCore.Persistence.V2

Namespace Persistence.V3
Public Class Version3Saver
    Implements ISaver

    ''' <summary>
    ''' Motor mapping is wired twice, once for standalone motors and once inside the motor group
    ''' mapper. Each copy gets its own spike, drive and scenery mappers, so motors written on their
    ''' own and motors written inside a group both write scenery through SceneryDataMapper3.
    ''' </summary>
    Sub New(ByVal s As Show)
        Me.Show = s

        Me.MotorMapper = New MotorDataMapper
        Me.MotorMapper.SpikeMapper = New SpikeDataMapper
        Me.MotorMapper.DriveMapper = New DriveDataMapper
        Me.MotorMapper.SceneryMapper = New SceneryDataMapper3

        Me.FxMapper = New FxDataMapper

        Me.MsgMapper = New MessengerDataMapper

        Me.OSCStagehandMapper = New OSCStagehandDataMapper

        Me.ModbusMapper = New ModbusDataMapper

        Me.MotorGroupMapper = New MotorGroupDataMapper
        Me.MotorGroupMapper.MotorMapper = New MotorDataMapper
        Me.MotorGroupMapper.MotorMapper.SpikeMapper = New SpikeDataMapper
        Me.MotorGroupMapper.MotorMapper.DriveMapper = New DriveDataMapper
        Me.MotorGroupMapper.MotorMapper.SceneryMapper = New SceneryDataMapper3

        Me.PlaybackDataMapper = New PlaybackDataMapper

        Me.CueDataMapper = New CueDataMapper3
        Me.CueDataMapper.Show = Me.Show

        ' The fx action mapper gets one sub-mapper for each action kind it writes: activate
        ' output, disable stagehand, disable output and soft stop.
        Me.FxActionMapper = New FxBaseActionDataMapper
        Me.FxActionMapper.ActivateFxOutputMapper = New ActivateFxOutputDataMapper
        Me.FxActionMapper.DeactivateStagehandMapper = New DisableStagehandDataMapper
        Me.FxActionMapper.DisableFxOutputMapper = New DisableFxOutputDataMapper
        Me.FxActionMapper.SoftStopMapper = New SoftStopDataMapper

        Me.PresetMapper = New PresetDataMapper3

        Me.WatchoutMapper = New WatchoutDataMapper
        Me.UDPShowControlMapper = New UDPShowControlDataMapper()
        Me.PSNMapper = New PSNDataMapper()
        Me.OSCMapper = New OSCDataMapper

        Me.ShowstopperMapper = New ShowstoppernetDataMapper
        Me.AddressableEStopMapper = New ShowstopperDataMapper
        Me.AddressableEStopMapper.ShowstopperNodeMapper = New ShowstopperNodeDataMapper

        Me.OSCInputTrigger = New OSCInputDataMapper
    End Sub
    Public Property MotorMapper As IMotorDataMapper Implements ISaver.MotorMapper

    Public Property FxMapper As IFxDataMapper Implements ISaver.FxMapper

    Public Property MsgMapper As IMessengerDataMapper Implements ISaver.MsgMapper

    Public Property OSCStagehandMapper As IOSCStagehandDataMapper Implements ISaver.OSCStagehandMapper

    Public Property ModbusMapper As IModbusDataMapper Implements ISaver.ModbusMapper

    Public Property MotorGroupMapper As IMotorGroupDataMapper Implements ISaver.MotorGroupMapper

    Public Property PlaybackDataMapper As IPlaybackDataMapper

    Public Property CueDataMapper As ICue3DataMapper

    <Obsolete("This is not used in V3")> Public Property OldCueMapper As IOldCueDataMapper Implements ISaver.OldCueMapper

    <Obsolete("This is not used in V3")> Public Property LinkMapper As IBaseCueLinkDataMapper Implements ISaver.LinkMapper

    Public Property FxActionMapper As IFxBaseActionDataMapper Implements ISaver.FxActionMapper

    Public Property PresetMapper As IPresetDataMapper Implements ISaver.PresetMapper

    Public Property WatchoutMapper As IWatchoutDataMapper Implements ISaver.WatchoutMapper
    Public Property UDPShowControlMapper As IUDPShowControlDataMapper Implements ISaver.UDPShowControlMapper
    Public Property PSNMapper As IPSNDataMapper Implements ISaver.PSNMapper

    Public Property OSCMapper As IOSCDataMapper Implements ISaver.OSCMapper

    Public Property ShowstopperMapper As IDataMapper Implements ISaver.ShowstopperMapper

    Public Property AddressableEStopMapper As IShowstopperDataMapper Implements ISaver.AddressableEStopMapper
    Public Property OSCInputTrigger As IOSCInputDataMapper Implements ISaver.OSCInputTrigger
    Public Property Show As Show Implements ISaver.Show

    ''' <summary>
    ''' Every section is written inside the single show element opened below. The order of the calls
    ''' fixes the order of the elements in the file.
    ''' </summary>
    Public Sub Save(writer As XmlWriter, settings As List(Of ISettings)) Implements ISaver.Save


        writer.WriteStartElement("show")

        writer.WriteStartElement("version")
        ' The version is written as the number 3.0, not as a string, so the file holds whatever
        ' form XmlWriter gives that double.
        writer.WriteValue(3.0)
        writer.WriteEndElement()

        writer.WriteStartElement("stageWidth")
        writer.WriteValue(Me.Show.Stage.StageWidth)
        writer.WriteEndElement()

        writer.WriteStartElement("stageDepth")
        writer.WriteValue(Me.Show.Stage.StageDepth)
        writer.WriteEndElement()

        writer.WriteStartElement("stageHeight")
        writer.WriteValue(Me.Show.Stage.StageHeight)
        writer.WriteEndElement()

        writer.WriteStartElement("runOnlyMode")
        writer.WriteValue(Me.Show.RunOnlyMode)
        writer.WriteEndElement()

        ' The stagehand collection is copied with ToList before the loop. MotorGroup is tested
        ' before Motor, so a stagehand that passes both tests is written as a motorGroup element.
        For Each s As Stagehand In CType(Me.Show.Stagehands, IEnumerable(Of Stagehand)).ToList
            If TypeOf s Is MotorGroup Then
                writer.WriteStartElement("motorGroup")
                Me.MotorGroupMapper.Save(writer, s)
            ElseIf TypeOf s Is Motor Then
                writer.WriteStartElement("motor")
                Me.MotorMapper.Save(writer, s)
            ElseIf TypeOf s Is Fx Then
                writer.WriteStartElement("fx")
                Me.FxMapper.Save(writer, s)
            ElseIf TypeOf s Is Messenger Then
                writer.WriteStartElement("messenger")
                Me.MsgMapper.Save(writer, s)
            ElseIf TypeOf s Is OSCStagehand Then
                writer.WriteStartElement("oscStagehand")
                Me.OSCStagehandMapper.Save(writer, s)
            ElseIf TypeOf s Is ModbusEffect Then
                writer.WriteStartElement("modbusEffect")
                Me.ModbusMapper.Save(writer, s)
            End If
            ' This closes the element opened by whichever branch matched. The mapper's output
            ' lands between that start and this end.
            writer.WriteEndElement()
        Next
        ' Playbacks and cues are also walked over ToList copies, each wrapped in its own element.
        For Each playback In Me.Show.Playbacks.ToList
            writer.WriteStartElement("playback")
            Me.PlaybackDataMapper.Save(writer, playback)
            writer.WriteEndElement()
        Next
        For Each c As Cue In Me.Show.Cues.ToList
            writer.WriteStartElement("cue")
            Me.CueDataMapper.Save(writer, c)
            writer.WriteEndElement()
        Next
        ' After all cues are written, the dirty flag is cleared on the cue collection of
        ' Show.Instance.
        Show.Instance.Cues.IsDirty = False
        ' Each Fx stagehand is written twice. It appears once above as an fx element and again
        ' here as an fxaction element, written through FxActionMapper after all the cues.
        Dim fxs = From s As Stagehand In Me.Show.Stagehands
                  Where TypeOf s Is Fx
        For Each fx As Stagehand In fxs
            writer.WriteStartElement("fxaction")
            Me.FxActionMapper.Save(writer, fx)
            writer.WriteEndElement()
        Next

        For Each preset In Me.Show.Presets.ToList
            writer.WriteStartElement("preset")
            Me.PresetMapper.Save(writer, preset)
            writer.WriteEndElement()
        Next
        ' As with cues, the preset collection on Show.Instance is marked clean once every preset
        ' is written.
        Show.Instance.Presets.IsDirty = False

        ' Each controller section is written exactly once, with the controller instance taken
        ' straight from the show.
        writer.WriteStartElement("watchout")
        Me.WatchoutMapper.Save(writer, Me.Show.WatchoutController)
        writer.WriteEndElement()

        writer.WriteStartElement("udpShowControl")
        Me.UDPShowControlMapper.Save(writer, Me.Show.UDPController)
        writer.WriteEndElement()

        writer.WriteStartElement("psn")
        Me.PSNMapper.Save(writer, Me.Show.PSNController)
        writer.WriteEndElement()

        writer.WriteStartElement("osc")
        Me.OSCMapper.Save(writer, Me.Show.OSCController)
        writer.WriteEndElement()

        writer.WriteStartElement("showstopperNet")
        Me.ShowstopperMapper.Save(writer, Me.Show.ShowstopperNet)
        writer.WriteEndElement()

        writer.WriteStartElement("showstopper")
        Me.AddressableEStopMapper.Save(writer, Me.Show.Showstopper)
        writer.WriteEndElement()

        writer.WriteStartElement("oscInputTrigger")
        Me.OSCInputTrigger.Save(writer, Me.Show.OSCTrigger)
        writer.WriteEndElement()

        ' Each settings object writes its own elements inside the show element, after all show
        ' data and before the element is closed.
        For Each s As ISettings In settings
            s.Save(writer)
        Next

        writer.WriteEndElement()
        ' Closing here ends the writer for the caller as well, so nothing can be added after Save
        ' returns.
        writer.Close()

        ' The show is marked clean only after the writer has closed. If any earlier step throws,
        ' IsDirty stays set.
        Me.Show.IsDirty = False

    End Sub

End Class
End Namespace
