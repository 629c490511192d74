' Reads a machine library out of an XML document by passing each item element to a library item
' mapper. That mapper's motor mapper holds the spike, drive and scenery mappers set up in the
' constructor. Load fails when there is no library element and otherwise returns one mapped item
' per item element, in document order. The ILoader entry for whole shows always throws, so callers
' must use the one-argument Load.
Imports System.Collections.ObjectModel

Namespace Persistence.V2

    ''' <summary>
    ''' Versions 1.0 to 2.1B shows
    ''' </summary>
    Public Class Version2LibraryLoader
        Implements ILoader

        ''' <summary>
        ''' Builds the mapper chain that Load relies on; the motor mapper is attached to
        ''' LibraryMapper, and this class's own MotorMapper property is left unset.
        ''' </summary>
        Public Sub New()
            Me.LibraryMapper = New LibraryItemDataMapper
            Me.LibraryMapper.MotorMapper = New Common.MotorDataMapper()
            Me.LibraryMapper.MotorMapper.SpikeMapper = New Common.SpikeDataMapper()
            Me.LibraryMapper.MotorMapper.DriveMapper = New Common.DriveDataMapper
            Me.LibraryMapper.MotorMapper.SceneryMapper = New SceneryDataMapper3
        End Sub

        ''' <summary>
        ''' Load returns a new collection and does not fill this list.
        ''' </summary>
        Public Property Library As List(Of MachineLibrary.MachineLibraryItem)

        Public Property LibraryMapper As ILibraryItemDataMapper
        Public Property MotorMapper As IMotorDataMapper Implements IPersistentObjects.MotorMapper
        Public Property IsSimulating As Boolean Implements ILoader.IsSimulating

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
        ''' Both element names are looked up with no XML namespace, so library or item elements in a
        ''' namespace are not found; one library element holding two item elements yields two mapped
        ''' items.
        ''' </summary>
        Public Function Load(xDoc As XDocument) As ObservableCollection(Of MachineLibrary.MachineLibraryItem)
            Dim result As New ObservableCollection(Of MachineLibrary.MachineLibraryItem)
            Dim xLibrary = xDoc.Descendants(XName.Get("library", ""))
            ' A document without any library element counts as malformed, while a library element
            ' with no items gives an empty collection.
            If xLibrary.Count = 0 Then
                Throw New FormatException("Library data not found")
            Else
                For Each xItem As XElement In xLibrary.Descendants(XName.Get("item", ""))
                    result.Add(Me.LibraryMapper.Load(xItem))
                Next
            End If
            Return result
        End Function

        ''' <summary>
        ''' Calling through ILoader.Load always throws NotSupportedException, because this loader
        ''' reads libraries, not whole shows.
        ''' </summary>
        Private Function Load1(xDoc As XDocument, settings As List(Of ISettings)) As Show Implements ILoader.Load
            Throw New NotSupportedException()
        End Function
    End Class

End Namespace
