' Turns one motor into an XML document whose layout matches what the motor import reads back. The
' constructor builds a motor data mapper and attaches spike, drive and scenery sub-mappers to it.
' Save depends on those sub-mappers being in place. It wraps the mapper's output in a single
' "motor" root element and closes the writer, so each call produces one finished document.
Imports System.Xml

Namespace Persistence.V2
    Public Class Version2MotorExport
        Implements ISaver

        '!!!!!!!! THIS IS NOW VERSION 2 EXPORT !!!!!!!!!!!

        Private _motor As Motor

        ''' <summary>
        ''' The sub-mapper setters below dereference MotorMapper, so it must be assigned first or
        ''' the constructor throws.
        ''' </summary>
        Sub New(ByVal m As Motor)
            _motor = m
            MotorMapper = New Common.MotorDataMapper
            MotorMapper.SpikeMapper = New Common.SpikeDataMapper
            MotorMapper.DriveMapper = New Common.DriveDataMapper
            ' Scenery is written with SceneryDataMapper3, the mapper the import side reads it with.
            MotorMapper.SceneryMapper = New SceneryDataMapper3
        End Sub

        ''' <summary>
        ''' Public and settable, so a caller can swap it before Save; a replacement must carry its
        ''' own spike, drive and scenery sub-mappers, since only the constructor sets them.
        ''' </summary>
        Public Property MotorMapper As IMotorDataMapper Implements IPersistentObjects.MotorMapper
        Private Property Show As Show Implements ISaver.Show


        'Data mappers - Not used in this interaction but required by interface
        Private Property FxMapper As IFxDataMapper Implements IPersistentObjects.FxMapper
        Private Property MsgMapper As IMessengerDataMapper Implements IPersistentObjects.MsgMapper
        Private Property OSCStagehandMapper As IOSCStagehandDataMapper Implements IPersistentObjects.OSCStagehandMapper
        Private Property ModbusMapper As IModbusDataMapper Implements IPersistentObjects.ModbusMapper
        Private Property MotorGroupMapper As IMotorGroupDataMapper Implements IPersistentObjects.MotorGroupMapper
        Private Property OldCueMapper As IOldCueDataMapper Implements IPersistentObjects.OldCueMapper
        Private Property LinkMapper As IBaseCueLinkDataMapper Implements IPersistentObjects.LinkMapper
        Private Property FxActionMapper As IFxBaseActionDataMapper Implements IPersistentObjects.FxActionMapper
        Private Property PresetMapper As IPresetDataMapper Implements IPersistentObjects.PresetMapper
        Private Property WatchoutMapper As IWatchoutDataMapper Implements IPersistentObjects.WatchoutMapper
        Private Property UDPShowControlMapper As IUDPShowControlDataMapper Implements IPersistentObjects.UDPShowControlMapper
        Private Property PSNMapper As IPSNDataMapper Implements IPersistentObjects.PSNMapper
        Private Property OSCMapper As IOSCDataMapper Implements IPersistentObjects.OSCMapper
        Private Property ShowstopperMapper As IDataMapper Implements IPersistentObjects.ShowstopperMapper
        Public Property AddressableEStopMapper As IShowstopperDataMapper Implements IPersistentObjects.AddressableEStopMapper
        Public Property OSCInputTrigger As IOSCInputDataMapper Implements IPersistentObjects.OSCInputTrigger

        Public Sub Save(writer As XmlWriter, ByVal settings As List(Of ISettings)) Implements ISaver.Save
            ' The import finds this element by the local name "motor" with no namespace, so
            ' renaming it or adding a namespace stops exported files from loading.
            writer.WriteStartElement("motor")
            MotorMapper.Save(writer, _motor)
            writer.WriteEndElement()
            ' Closing the writer here ends the document, and the caller can't write to it after
            ' Save returns.
            writer.Close()
        End Sub

    End Class
End Namespace
