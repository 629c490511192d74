' Reads one motor from an XDocument written by the matching export and registers it with the
' running show. The constructor stores a target Show and wires the same motor, spike, drive and
' scenery mappers that the export uses, so both sides agree on the element layout. Load finds the
' motor element and lets the mapper build the motor. It then hands the motor to the global Show
' singleton, not to the stored Show, and returns the stored Show.
Imports System.Windows
Imports System.Xml.Linq
Imports System.Linq

Namespace Persistence.V2
    Public Class Version2MotorImport
      Implements ILoader

        ''' <summary>
        ''' The Show kept here is only what Load returns; the loaded motor is added elsewhere.
        ''' </summary>
        Sub New(ByVal s As Show)
            Me.Show = s
            MotorMapper = New Common.MotorDataMapper
            MotorMapper.SpikeMapper = New Common.SpikeDataMapper
            MotorMapper.DriveMapper = New Common.DriveDataMapper
            ' Scenery is read through SceneryDataMapper3, the mapper used on export; it hands a
            ' file without a scenery version to SceneryDataConversionMapper.
            MotorMapper.SceneryMapper = New SceneryDataMapper3
        End Sub


        Public Property Show As Show 'Keep track of the Show
        Public Property MotorMapper As IMotorDataMapper Implements IPersistentObjects.MotorMapper
        Public Property IsSimulating As Boolean Implements ILoader.IsSimulating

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

        Public Function Load(xDoc As XDocument, ByVal settings As List(Of ISettings)) As Show Implements ILoader.Load

            ' Descendants matches "motor" elements at any depth in the empty namespace, so it
            ' finds the exported root and would also find a motor nested inside a larger document.
            Dim nonDeviceElement = xDoc.Descendants(XName.Get("motor", ""))
            ' First takes the earliest match in document order, which in an exported file is the
            ' root; with no motor element it throws InvalidOperationException before anything is
            ' added.
            Dim m = MotorMapper.Load(nonDeviceElement.First)
            ' This adds to the singleton's Stagehands, not to Me.Show, so if those differ the
            ' returned Show does not contain the motor.
            Global.Zenletix.SpikemarkCore.Show.Instance.Stagehands.AddNewMotor(m, True)

            ' The Show from the constructor, which this method does not modify.
            Return Me.Show

        End Function

    End Class
End Namespace
