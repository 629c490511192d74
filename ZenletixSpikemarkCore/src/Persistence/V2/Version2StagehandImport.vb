' Imports stagehands from a show file into a show supplied at construction: the constructor builds
' mappers for motors, effects, messengers, OSC stagehands, Modbus effects and motor groups, and
' Load reads the first element of each of those kinds from the XDocument, turns it into an object
' through the matching mapper and adds it to the show's stagehands. The other mapper properties
' exist to satisfy the interfaces and are only ever set by callers; Load does not read them. The
' same show object that was given to the constructor is what Load returns.
Imports System.Xml.Linq

Namespace Persistence.V2
''' <summary>
''' Disk.Load can call this through its ILoader property; it sets IsSimulating before calling Load.
''' </summary>
Public Class Version2StagehandImport : Implements ILoader
    Private _Show As Show
    Public Property Show As Show
        Get
            Return Me._Show
        End Get
        Set(value As Show)
            Me._Show = value
        End Set
    End Property

    Private _MotorMapper As IMotorDataMapper
    Public Property MotorMapper As IMotorDataMapper Implements IPersistentObjects.MotorMapper
        Get
            Return _MotorMapper
        End Get
        Set(value As IMotorDataMapper)
            _MotorMapper = value
        End Set
    End Property
    Private _FxMapper As IFxDataMapper
    Public Property FxMapper As IFxDataMapper Implements IPersistentObjects.FxMapper
        Get
            Return _FxMapper
        End Get
        Set(value As IFxDataMapper)
            _FxMapper = value
        End Set
    End Property
    Private _MsgMapper As IMessengerDataMapper
    Public Property MsgMapper As IMessengerDataMapper Implements IPersistentObjects.MsgMapper
        Get
            Return _MsgMapper
        End Get
        Set(value As IMessengerDataMapper)
            _MsgMapper = value
        End Set
    End Property
    Private _OSCStagehandMapper As IOSCStagehandDataMapper
    Public Property OSCStagehandMapper As IOSCStagehandDataMapper Implements IPersistentObjects.OSCStagehandMapper
        Get
            Return _OSCStagehandMapper
        End Get
        Set(value As IOSCStagehandDataMapper)
            _OSCStagehandMapper = value
        End Set
    End Property
    Private _ModbusMapper As IModbusDataMapper
    Public Property ModbusMapper As IModbusDataMapper Implements IPersistentObjects.ModbusMapper
        Get
            Return Me._ModbusMapper
        End Get
        Set(value As IModbusDataMapper)
            Me._ModbusMapper = value
        End Set
    End Property

    Private _MotorGroupMapper As IMotorGroupDataMapper
    Public Property MotorGroupMapper As IMotorGroupDataMapper Implements IPersistentObjects.MotorGroupMapper
        Get
            Return Me._MotorGroupMapper
        End Get
        Set(value As IMotorGroupDataMapper)
            Me._MotorGroupMapper = value
        End Set
    End Property

    Private _OldCueMapper As IOldCueDataMapper
    Public Property OldCueMapper As IOldCueDataMapper Implements IPersistentObjects.OldCueMapper
        Get
            Return Me._OldCueMapper
        End Get
        Set(value As IOldCueDataMapper)
            Me._OldCueMapper = value
        End Set
    End Property

    Private _LinkMapper As IBaseCueLinkDataMapper
    Public Property LinkMapper As IBaseCueLinkDataMapper Implements IPersistentObjects.LinkMapper
        Get
            Return Me._LinkMapper
        End Get
        Set(value As IBaseCueLinkDataMapper)
            Me._LinkMapper = value
        End Set
    End Property


    Private _FxActionMapper As IFxBaseActionDataMapper
    Public Property FxActionMapper As IFxBaseActionDataMapper Implements IPersistentObjects.FxActionMapper
        Get
            Return Me._FxActionMapper
        End Get
        Set(value As IFxBaseActionDataMapper)
            Me._FxActionMapper = value
        End Set
    End Property

    Private _PresetMapper As IPresetDataMapper
    Public Property PresetMapper As IPresetDataMapper Implements IPersistentObjects.PresetMapper
        Get
            Return Me._PresetMapper
        End Get
        Set(value As IPresetDataMapper)
            Me._PresetMapper = value
        End Set
    End Property
    Private _WatchoutMapper As IWatchoutDataMapper
    Public Property WatchoutMapper As IWatchoutDataMapper Implements IPersistentObjects.WatchoutMapper
        Get
            Return Me._WatchoutMapper
        End Get
        Set(value As IWatchoutDataMapper)
            Me._WatchoutMapper = value
        End Set
    End Property

    Private _UDPShowControlMapper As IUDPShowControlDataMapper
    Public Property UDPShowControlMapper As IUDPShowControlDataMapper Implements IPersistentObjects.UDPShowControlMapper
        Get
            Return Me._UDPShowControlMapper
        End Get
        Set(value As IUDPShowControlDataMapper)
            Me._UDPShowControlMapper = value
        End Set
    End Property

    Private _PSNMapper As IPSNDataMapper
    Public Property PSNMapper As IPSNDataMapper Implements IPersistentObjects.PSNMapper
        Get
            Return Me._PSNMapper
        End Get
        Set(value As IPSNDataMapper)
            Me._PSNMapper = value
        End Set
    End Property

    Private _OSCMapper As IOSCDataMapper
    Public Property OSCMapper As IOSCDataMapper Implements IPersistentObjects.OSCMapper
        Get
            Return Me._OSCMapper
        End Get
        Set(value As IOSCDataMapper)
            Me._OSCMapper = value
        End Set
    End Property

    Private _ShowstopperMapper As IDataMapper
    Public Property ShowstopperMapper As IDataMapper Implements IPersistentObjects.ShowstopperMapper
        Get
            Return Me._ShowstopperMapper
        End Get
        Set(value As IDataMapper)
            Me._ShowstopperMapper = value
        End Set
    End Property

    Private _AddressableEStopMapper As IShowstopperDataMapper
    Public Property AddressableEStopMapper As IShowstopperDataMapper Implements IPersistentObjects.AddressableEStopMapper
        Get
            Return Me._AddressableEStopMapper
        End Get
        Set(value As IShowstopperDataMapper)
            Me._AddressableEStopMapper = value
        End Set
    End Property

    ''' <summary>
    ''' Disk.Load copies the current show's simulation state into this before loading; Load itself
    ''' never reads it.
    ''' </summary>
    Private _IsSimulating As Boolean
    Public Property IsSimulating As Boolean Implements ILoader.IsSimulating
        Get
            Return Me._IsSimulating
        End Get
        Set(value As Boolean)
            Me._IsSimulating = value
        End Set
    End Property

    Private _OSCInputTrigger As IOSCInputDataMapper
    Public Property OSCInputTrigger As IOSCInputDataMapper Implements IPersistentObjects.OSCInputTrigger
        Get
            Return Me._OSCInputTrigger
        End Get
        Set(value As IOSCInputDataMapper)
            Me._OSCInputTrigger = value
        End Set
    End Property

    ''' <summary>
    ''' Each outer mapper must be created before its sub-mappers are assigned, since the sub-mapper
    ''' lines dereference it and would throw on Nothing.
    ''' </summary>
    Public Sub New(ByVal s As Show)
        Me.Show = s
        ' Motors get a common motor mapper with spike, drive and scenery sub-mappers, the scenery
        ' one being the SceneryDataMapper3 type.
        MotorMapper = New Common.MotorDataMapper
        MotorMapper.SpikeMapper = New Common.SpikeDataMapper
        MotorMapper.DriveMapper = New Common.DriveDataMapper
        MotorMapper.SceneryMapper = New SceneryDataMapper3
        FxMapper = New Common.FxDataMapper
        MsgMapper = New Common.MessengerDataMapper
        OSCStagehandMapper = New Common.OSCStagehandDataMapper
        ModbusMapper = New Common.ModbusDataMapper
        MotorGroupMapper = New Common.MotorGroupDataMapper
        ' The motor group mapper gets its own separate motor mapper chain, built the same way as
        ' the top-level one, rather than sharing MotorMapper.
        MotorGroupMapper.MotorMapper = New Common.MotorDataMapper
        MotorGroupMapper.MotorMapper.SpikeMapper = New Common.SpikeDataMapper
        MotorGroupMapper.MotorMapper.DriveMapper = New Common.DriveDataMapper
        MotorGroupMapper.MotorMapper.SceneryMapper = New SceneryDataMapper3

    End Sub

    ''' <summary>
    ''' The settings list is accepted to match ILoader but is not passed to any mapper here. Each
    ''' element kind is handled independently, in the order motor, fx, motorGroup, messenger,
    ''' oscStagehand, modbusEffect, so a file with none of them returns the show unchanged.
    ''' </summary>
    Public Function Load(ByVal xDoc As XDocument, ByVal settings As List(Of ISettings)) As Show Implements ILoader.Load
        ' Descendants searches the whole tree at any depth, so a motor element nested inside a
        ' motorGroup also matches and can be the one picked if it comes first in document order.
        Dim motors = xDoc.Descendants(XName.Get("motor"))
        ' If we have a motor element in the file
        If motors.Any Then
            ' Only the first matching element is imported; with three motor elements, the second
            ' and third are ignored.
            Dim m = MotorMapper.Load(motors.First)
            ' New is okay here; editor comes with its own show
            Show.Instance.Stagehands.AddNewMotor(m, True)
        End If

        ' Effects follow the same pattern: the first fx element found anywhere in the document is
        ' mapped and added.
        Dim fxs = xDoc.Descendants(XName.Get("fx"))
        If fxs.Any Then
            Dim f = FxMapper.Load(fxs.First)
            Show.Instance.Stagehands.AddNewFx(f, True)
        End If

        ' The group's motors are read by the group mapper's own motor mapper, separate from the
        ' motor imported above.
        Dim motorGroups = xDoc.Descendants(XName.Get("motorGroup"))
        If motorGroups.Any Then
            Dim mg = MotorGroupMapper.Load(motorGroups.First)
            ' New is okay here because editor comes with its own show
            Show.Instance.Stagehands.AddNewMotorGroup(mg, True)
        End If

        ' The variable name m is reused here in a new block scope, so it does not clash with the
        ' motor variable above.
        Dim messengers = xDoc.Descendants(XName.Get("messenger"))
        If messengers.Any Then
            Dim m = MsgMapper.Load(messengers.First)
            Show.Instance.Stagehands.AddNewMessenger(m, True)
        End If

        ' OSC stagehands use the oscStagehand element name, not the osc element name.
        Dim oscs = xDoc.Descendants(XName.Get("oscStagehand"))
        If oscs.Any Then
            Dim o = OSCStagehandMapper.Load(oscs.First)
            Show.Instance.Stagehands.AddNewOSCStagehand(o, True)
        End If

        ' Modbus effects are added last; an exception thrown by any earlier mapper stops the load
        ' before this point, leaving the stagehands added so far in place.
        Dim modbusEffects = xDoc.Descendants(XName.Get("modbusEffect"))
        If modbusEffects.Any Then
            Dim mb = ModbusMapper.Load(modbusEffects.First)
            Show.Instance.Stagehands.AddNewModbusEffect(mb, True)
        End If

        ' The result is the Show property set in the constructor; if that was Nothing, Nothing is
        ' returned even though stagehands were added through Show.Instance.
        Return Show
    End Function

End Class
End Namespace
