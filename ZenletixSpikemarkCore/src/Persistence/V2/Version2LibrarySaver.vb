' Writes a machine library as XML, using the same chain of library item, motor, spike, drive and
' scenery mapper types that the matching loader builds. Save wraps the items of the Library list
' in one library element and lets the item mapper write each item in list order. It then closes
' the writer, so Library must be assigned before Save is called.
Imports System.Xml

Namespace Persistence.V2

    ''' <summary>
    ''' Saves the V1.0 to 2.1B Spikemark systems
    ''' </summary>
    Public Class Version2LibrarySaver
        Implements ISaver

        ''' <summary>
        ''' Matches the loader's constructor, so saving and loading go through the same mapper
        ''' types.
        ''' </summary>
        Public Sub New()
            Me.LibraryMapper = New LibraryItemDataMapper
            Me.LibraryMapper.MotorMapper = New Common.MotorDataMapper()
            Me.LibraryMapper.MotorMapper.SpikeMapper = New Common.SpikeDataMapper()
            Me.LibraryMapper.MotorMapper.DriveMapper = New Common.DriveDataMapper
            Me.LibraryMapper.MotorMapper.SceneryMapper = New SceneryDataMapper3
        End Sub

        ''' <summary>
        ''' Save walks this list: if it is Nothing, the For Each throws NullReferenceException, and
        ''' an empty list writes an empty library element.
        ''' </summary>
        Public Property Library As List(Of MachineLibrary.MachineLibraryItem)

        Public Property LibraryMapper As ILibraryItemDataMapper
        Public Property MotorMapper As IMotorDataMapper Implements IPersistentObjects.MotorMapper
        ''' <summary>
        ''' Required by ISaver; Save writes only Library, not this show.
        ''' </summary>
        Public Property Show As Show Implements ISaver.Show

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
        Private Property OSCInputTrigger As IOSCInputDataMapper Implements IPersistentObjects.OSCInputTrigger

        ''' <summary>
        ''' Save the machine library to the given XML writer
        ''' </summary>
        Public Sub Save(writer As XmlWriter, settings As List(Of ISettings)) Implements ISaver.Save
            ' With three items, the output is one library element whose three children come from
            ' LibraryMapper.Save, in list order.
            writer.WriteStartElement("library")
            For Each item As MachineLibrary.MachineLibraryItem In Me.Library
                LibraryMapper.Save(writer, item)
            Next
            writer.WriteEndElement()
            ' Closing here finishes the output on the caller's writer, which cannot take any more
            ' writes after Save returns, even though Save did not create it.
            writer.Close()
        End Sub
    End Class

End Namespace
