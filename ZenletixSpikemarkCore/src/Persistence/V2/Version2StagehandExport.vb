' Writes one stagehand on its own as an XML fragment. It uses the element names motorGroup, motor,
' fx, messenger, oscStagehand and modbusEffect, which Version2NewFromShow also searches for. The
' constructor stores the stagehand and builds only the mappers for those six kinds, giving each
' motor mapper a scenery mapper as well. Save tests the stagehand against each type in turn, wraps
' the matching mapper's output in its element and then closes the writer it was given.
Imports Zenletix.SpikemarkCore.Persistence.Common

Namespace Persistence.V2
Public Class Version2StagehandExport
    Implements ISaver

    ''' <summary>
    ''' Only the stagehand mappers are created here. OldCueMapper, LinkMapper, the network mappers,
    ''' the showstopper mappers, OSCInputTrigger and Show remain Nothing unless set by the caller.
    ''' </summary>
    Public Sub New(s As Stagehand)
        _stagehand = s

        MotorMapper = New Persistence.Common.MotorDataMapper()
        MotorMapper.SpikeMapper = New Persistence.Common.SpikeDataMapper()
        MotorMapper.DriveMapper = New Persistence.Common.DriveDataMapper()
        MotorMapper.SceneryMapper = New SceneryDataMapper3() ' has to be changed whenever format of scenery list is changed

        FxMapper = New Persistence.Common.FxDataMapper()
        MsgMapper = New Persistence.Common.MessengerDataMapper()
        OSCStagehandMapper = New Persistence.Common.OSCStagehandDataMapper()
        ModbusMapper = New Persistence.Common.ModbusDataMapper()

        MotorGroupMapper = New Persistence.Common.MotorGroupDataMapper()
        MotorGroupMapper.MotorMapper = New Persistence.Common.MotorDataMapper()
        MotorGroupMapper.MotorMapper.SpikeMapper = New Persistence.Common.SpikeDataMapper()
        MotorGroupMapper.MotorMapper.DriveMapper = New Persistence.Common.DriveDataMapper()
        ' The group's own motor mapper also gets a SceneryDataMapper3, so motors inside a group
        ' use the same scenery format as a single motor.
        MotorGroupMapper.MotorMapper.SceneryMapper = New SceneryDataMapper3()
    End Sub

    Public Property MotorMapper As Persistence.IMotorDataMapper Implements IPersistentObjects.MotorMapper
    Public Property FxMapper As Persistence.IFxDataMapper Implements IPersistentObjects.FxMapper
    Public Property MsgMapper As Persistence.IMessengerDataMapper Implements IPersistentObjects.MsgMapper
    Public Property OSCStagehandMapper As Persistence.IOSCStagehandDataMapper Implements IPersistentObjects.OSCStagehandMapper
    Public Property ModbusMapper As Persistence.IModbusDataMapper Implements IPersistentObjects.ModbusMapper
    Public Property MotorGroupMapper As Persistence.IMotorGroupDataMapper Implements IPersistentObjects.MotorGroupMapper
    Public Property OldCueMapper As Persistence.IOldCueDataMapper Implements IPersistentObjects.OldCueMapper
    Public Property LinkMapper As Persistence.IBaseCueLinkDataMapper Implements IPersistentObjects.LinkMapper
    Public Property FxActionMapper As Persistence.IFxBaseActionDataMapper Implements IPersistentObjects.FxActionMapper
    Public Property PresetMapper As Persistence.IPresetDataMapper Implements IPersistentObjects.PresetMapper
    Public Property WatchoutMapper As Persistence.IWatchoutDataMapper Implements IPersistentObjects.WatchoutMapper
    Public Property UDPShowControlMapper As Persistence.IUDPShowControlDataMapper Implements IPersistentObjects.UDPShowControlMapper
    Public Property PSNMapper As Persistence.IPSNDataMapper Implements IPersistentObjects.PSNMapper
    Public Property OSCMapper As Persistence.IOSCDataMapper Implements IPersistentObjects.OSCMapper
    Public Property ShowstopperMapper As Persistence.IDataMapper Implements IPersistentObjects.ShowstopperMapper
    Public Property AddressableEStopMapper As Persistence.IShowstopperDataMapper Implements IPersistentObjects.AddressableEStopMapper
    ''' <summary>
    ''' Not set by the constructor and not read by Save.
    ''' </summary>
    Public Property Show As Show Implements ISaver.Show
    Public Property OSCInputTrigger As Persistence.IOSCInputDataMapper Implements IPersistentObjects.OSCInputTrigger
    Private _stagehand As Stagehand
    ''' <summary>
    ''' The motor group case is tested first and is the only branch that returns at once. The later
    ''' branches each test the stagehand again after an earlier match has closed the writer.
    ''' </summary>
    Public Sub Save(writer As Xml.XmlWriter, settings As System.Collections.Generic.List(Of ISettings)) Implements ISaver.Save
        Dim mg As MotorGroup = TryCast(_stagehand, MotorGroup)
        If mg IsNot Nothing Then
            writer.WriteStartElement("motorGroup")
            MotorGroupMapper.Save(writer, mg)
            writer.WriteEndElement()

            ' This closes the caller's writer, so nothing more can be written to it after Save.
            writer.Close()
            Return
        End If

        ' Each element name written here is the one Load passes to Descendants for that kind of
        ' stagehand.
        Dim m As Motor = TryCast(_stagehand, Motor)
        If m IsNot Nothing Then
            writer.WriteStartElement("motor")
            MotorMapper.Save(writer, m)
            writer.WriteEndElement()

            writer.Close()
        End If
        Dim fxItem As Fx = TryCast(_stagehand, Fx)
        If fxItem IsNot Nothing Then
            writer.WriteStartElement("fx")
            FxMapper.Save(writer, fxItem)
            writer.WriteEndElement()

            writer.Close()
        End If
        Dim msn As Messenger = TryCast(_stagehand, Messenger)
        If msn IsNot Nothing Then
            writer.WriteStartElement("messenger")
            MsgMapper.Save(writer, msn)
            writer.WriteEndElement()

            writer.Close()
        End If
        Dim osc As OSCStagehand = TryCast(_stagehand, OSCStagehand)
        If osc IsNot Nothing Then
            writer.WriteStartElement("oscStagehand")
            OSCStagehandMapper.Save(writer, osc)
            writer.WriteEndElement()

            writer.Close()
        End If

        ' If the stagehand matches none of these six types, nothing is written and the writer
        ' stays open.
        Dim modbus As ModbusEffect = TryCast(_stagehand, ModbusEffect)
        If modbus IsNot Nothing Then
            writer.WriteStartElement("modbusEffect")
            ModbusMapper.Save(writer, modbus)
            writer.WriteEndElement()

            writer.Close()
        End If

    End Sub
End Class
End Namespace
