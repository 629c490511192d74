' Presents one Motor to the WPF views. It wraps the backing Motor, builds child view models for
' its scenery, position, speed, load cell, faults and PID tuning, and derives display text,
' brushes and visibilities from the motor's state, drive, connection and load cell. The
' constructor attaches one handler to property changes on the motor and five of its parts, and
' that handler turns each source property name into change notifications for the derived
' properties that read it. A second handler mirrors the motor's Spikes collection into the
' inherited Spikes list of SpikeVM wrappers, so spikes are added through the backing motor. When
' the motor belongs to a group, sequencing and drag-and-drop go through the parent MotorGroupVM
' instead of the motor alone.
Option Explicit On
Option Strict On
Option Infer On

Imports System
Imports System.Collections.Generic
Imports System.ComponentModel
Imports System.Collections.Specialized
Imports System.Linq
Imports System.Windows
Imports System.Windows.Media
Imports System.Xml.Linq
Imports Zenletix.SpikemarkCore
Imports Zenletix.SpikemarkCore.MotorStates
Imports Zenletix.SpikemarkCore.Auth.Aspects
Imports Zenletix.SpikemarkCore.Spikes
Imports Zenletix.SpikemarkCore.StagehandHardware
Imports Zenletix.SpikemarkWPF.Commands.StagehandCommands
Imports Zenletix.SpikemarkWPF.Resources
Imports Zenletix.SpikemarkWPF.ViewModels
Imports Zenletix.SpikemarkWPF.ViewModels.Movements
Imports Zenletix.SpikemarkWPF.ViewModels.Stagehands
Imports ZENLETIX.Logging


Namespace ViewModels.Stagehands
Public Class MotorVM
    Inherits StagehandVM

    Private Const SOFT_LIMIT_ACTIVATED_COLOR As String = "#FFdeae00"
    Private Const ASYMMETRIC_RAMPS_STR As String = "Asymmetric Ramps"
    Private Const SYMMETRIC_RAMPS_STR As String = "Symmetric Ramps"

    ''' <summary>
    ''' The domain motor this view model presents. It is fixed at construction, and every derived
    ''' property below reads from it.
    ''' </summary>
    Private ReadOnly _backingMotor As Motor

    Private _scenery As SceneryViewModel

    Private _positionVM As PositionViewModel
    Private _speedVM As SpeedViewModel
    Private _loadCellVM As LoadCellViewModel
    Private _faultsVM As FaultsViewModel
    Private _pidVM As PIDViewModel

    ''' <summary>
    ''' Display strings offered in the simulation version picker. Both entries are matched as
    ''' strings in the constructor and in UpdateBackingMotorSimulationVersion, so renaming one of
    ''' the constants changes both the list and the mapping.
    ''' </summary>
    Private ReadOnly _simulationHardwareVersions As List(Of String)
    ''' <summary>
    ''' Current picker text. When it is written back to the motor, only whether it equals
    ''' ASYMMETRIC_RAMPS_STR matters.
    ''' </summary>
    Private _selectedSimulationHardwareVersion As String


    ''' <summary>
    ''' This creates the Motor and create the Motor scenery which is added to the background 3D view.
    ''' </summary>
    ''' <param name="motor"></param>
    Public Sub New(ByVal motor As Motor)
        ' Convenience overload with no tags delegate and no parent group.
        Me.New(motor, Nothing)
    End Sub

    ''' <summary>
    ''' This creates the Motor and create the Motor scenery which is added to the background 3D view.
    ''' </summary>
    ''' <param name="motor"></param>
    ''' <param name="myTagsDelegate"></param>
    ''' <param name="group"></param>
    Public Sub New(ByVal motor As Motor, ByVal myTagsDelegate As MyTagsDelegate, Optional ByVal group As MotorGroupVM = Nothing)
        MyBase.New(motor, myTagsDelegate)

        ' Set the backing object 
        _backingMotor = motor

        ' Set the motor group parent if any
        If group IsNot Nothing Then
            ' The parent is stored before AddMotor is called, so the group receives a motor whose
            ' ParentGroupVm already points back at it.
            ParentGroupVm = group
            ParentGroupVm.AddMotor(Me)
        End If

        ' Scenery is created here because StateColorBrush reads its Opacity and
        ' OnIsIncludedInFilterChanged writes it.
        Scenery = New SceneryViewModel(Me, _backingMotor.Scenery)
        PositionVM = New PositionViewModel(_backingMotor.Position)
        SpeedVM = New SpeedViewModel(_backingMotor.Speed)
        LoadCellVM = New LoadCellViewModel(_backingMotor.LoadCell)
        FaultsVM = New FaultsViewModel(_backingMotor.Faults)
        PIDVM = New PIDViewModel(_backingMotor.PidTuning)

        ' Spikes that already exist are copied once here. Later additions and removals reach
        ' Spikes only through SpikesCollectionChanged, which is subscribed below.
        PopulateSpikesFromBackingMotor()

        _simulationHardwareVersions = New List(Of String)
        _simulationHardwareVersions.Add(ASYMMETRIC_RAMPS_STR)
        _simulationHardwareVersions.Add(SYMMETRIC_RAMPS_STR)

        ' Asymmetric is the default display. Only the exact symmetric hardware version constant
        ' selects the symmetric entry, so any other version the motor reports shows as asymmetric.
        _selectedSimulationHardwareVersion = ASYMMETRIC_RAMPS_STR
        If _backingMotor.SimulatingHardwareVersion = StagehandHardwareInfo.SYMMETRIC_ACCEL_DECEL_HARDWARE_VERSION Then
            _selectedSimulationHardwareVersion = SYMMETRIC_RAMPS_STR
        End If

        ' All six property sources share one handler that looks only at the property name, not the
        ' sender. A name such as Value or Status therefore triggers the same notifications
        ' whichever part raised it.
        AddHandler _backingMotor.PropertyChanged, AddressOf HandleBackingMotorPropertyChanged
        AddHandler _backingMotor.Position.PropertyChanged, AddressOf HandleBackingMotorPropertyChanged
        AddHandler _backingMotor.Faults.PropertyChanged, AddressOf HandleBackingMotorPropertyChanged
        AddHandler _backingMotor.Drive.PropertyChanged, AddressOf HandleBackingMotorPropertyChanged
        AddHandler _backingMotor.Connection.PropertyChanged, AddressOf HandleBackingMotorPropertyChanged
        AddHandler motor.LoadCell.PropertyChanged, AddressOf HandleBackingMotorPropertyChanged
        AddHandler _backingMotor.Spikes.CollectionChanged, AddressOf SpikesCollectionChanged

    End Sub

#Region " Properties "

    Public ReadOnly Property BackingMotor() As Motor
        Get
            Return _backingMotor
        End Get
    End Property

    ''' <summary>
    ''' Setters in this region raise a notification only when a different instance is assigned,
    ''' since the test compares references. Reassigning the same object is silent.
    ''' </summary>
    Public Property Scenery() As SceneryViewModel
        Get
            Return _scenery
        End Get
        Set(ByVal Value As SceneryViewModel)
            If _scenery IsNot Value Then
                _scenery = Value
                NotifyPropertyChanged("Scenery")
            End If
        End Set
    End Property

    Public Property PositionVM() As PositionViewModel
        Get
            Return _positionVM
        End Get
        Set(ByVal Value As PositionViewModel)
            If _positionVM IsNot Value Then
                _positionVM = Value
                NotifyPropertyChanged("PositionVM")
            End If
        End Set
    End Property

    Public Property SpeedVM() As SpeedViewModel
        Get
            Return _speedVM
        End Get
        Set(ByVal Value As SpeedViewModel)
            If _speedVM IsNot Value Then
                _speedVM = Value
                NotifyPropertyChanged("SpeedVM")
            End If
        End Set
    End Property

    Public Property LoadCellVM() As LoadCellViewModel
        Get
            Return _loadCellVM
        End Get
        Set(ByVal Value As LoadCellViewModel)
            If _loadCellVM IsNot Value Then
                _loadCellVM = Value
                NotifyPropertyChanged("LoadCellVM")
            End If
        End Set
    End Property

    Public Property FaultsVM() As FaultsViewModel
        Get
            Return _faultsVM
        End Get
        Set(ByVal Value As FaultsViewModel)
            If _faultsVM IsNot Value Then
                _faultsVM = Value
                NotifyPropertyChanged("FaultsVM")
            End If
        End Set
    End Property

    Public Property PIDVM() As PIDViewModel
        Get
            Return _pidVM
        End Get
        Set(ByVal Value As PIDViewModel)
            If _pidVM IsNot Value Then
                _pidVM = Value
                NotifyPropertyChanged("PIDVM")
            End If
        End Set
    End Property

    ''' <summary>
    ''' The brush to use for the solid color icon showing the stagehand state.
    ''' </summary>
    Public Overrides ReadOnly Property StagehandStateBrush() As Brush
        Get
            ' Every motor state type needs an entry in MotorStateIcons.
            Return StagehandBrushes.MotorStateIcons.Item(BackingMotor.State.GetType())
        End Get
    End Property

    ''' <summary>
    ''' The style to use for the stagehand state icon.
    ''' </summary>
    Public Overrides ReadOnly Property StagehandStateIconStyle() As Style
        Get
            ' FindResource searches the application resources and throws if the key is missing.
            ' TryCast yields Nothing if the resource is not a Style.
            Return TryCast(Application.Current.FindResource("MotorStagehandStatusIconStyle"), Style)
        End Get
    End Property

    ''' <summary>
    ''' The text describing the current state of the stagehand.
    ''' </summary>
    Public Overrides ReadOnly Property StagehandStateDescription() As String
        Get
            ' Refreshed through the State notification in HandleBackingMotorPropertyChanged.
            Return BackingMotor.State.StateName
        End Get
    End Property

#End Region

    Public ReadOnly Property StateColorBrush() As Brush
        Get
            ' A new brush is built on each read. Its colour is fully opaque from StateColor, and
            ' its transparency comes only from Scenery.Opacity, which OnIsIncludedInFilterChanged
            ' switches between the visible and hidden values.
            Return New SolidColorBrush(StateColor) With {.Opacity = Scenery.Opacity}
        End Get
    End Property

    Public ReadOnly Property StateColor() As Color

        Get
            Dim transparentPurple As Color = Colors.Purple
            ' The base colour is the state border colour, except for Idle, which uses light yellow
            ' instead of its border brush.
            transparentPurple = StateBorderColor.Color
            If TypeOf (BackingMotor.State) Is Idle Then
                transparentPurple = Colors.LightYellow

            End If

            Dim answer As Color
            ' Alpha is forced to 255 while the RGB channels are kept, so transparency comes only
            ' from the brush opacity. For example, ARGB (128, 200, 100, 50) becomes (255, 200,
            ' 100, 50).
            If Not transparentPurple.A = 255 Then
                answer = Color.FromArgb(255, transparentPurple.R, transparentPurple.G, transparentPurple.B)
            Else
                answer = transparentPurple
            End If
            Return answer

        End Get

    End Property

    ''' <summary>
    ''' Returns the dark gray brush when the motor is idle.
    ''' Other states correspond to the bar color in a stagehand block
    ''' </summary>
    Public Overrides ReadOnly Property StateBorderColor() As SolidColorBrush
        Get
            ' Branches are tested in order and the first TypeOf match wins, so a state class that
            ' derives from more than one listed type gets the colour of the earliest branch.
            ' States that match none fall back to the disarmed brush, the same as Idle.
            If TypeOf (BackingMotor.State) Is Complete Then
                Return MotionColors.FinishedBackgroundBrush
            ElseIf TypeOf (BackingMotor.State) Is Disconnected Then
                Return MotionColors.UnknownBackgroundBrush
            ElseIf TypeOf (BackingMotor.State) Is EStop Or _
                TypeOf (BackingMotor.State) Is FwdLimit Or _
                TypeOf (BackingMotor.State) Is RevLimit Or _
                TypeOf (BackingMotor.State) Is SoftStopping Or _
                TypeOf (BackingMotor.State) Is PositionError Or _
                TypeOf (BackingMotor.State) Is GroupError Or _
                TypeOf (BackingMotor.State) Is EStop Or _
                TypeOf (BackingMotor.State) Is UltimateLimit Or _
                TypeOf (BackingMotor.State) Is XGroove Or _
                TypeOf (BackingMotor.State) Is DriveFault Or _
                TypeOf (BackingMotor.State) Is Overweight Or _
                TypeOf (BackingMotor.State) Is Underweight Or _
                TypeOf (BackingMotor.State) Is LoadCellMismatchAbort Or _
                TypeOf (BackingMotor.State) Is FwdInterlock Or _
                TypeOf (BackingMotor.State) Is RevInterlock Or _
                TypeOf (BackingMotor.State) Is AllStopInterlock Or _
                TypeOf (BackingMotor.State) Is BrakeFault Or _
                TypeOf (BackingMotor.State) Is ExternalFault Then
                ' Every fault, limit, interlock, weight and stopping state listed above shares the
                ' aborted colour.
                Return MotionColors.AbortedBackgroundBrush
            ElseIf TypeOf (BackingMotor.State) Is Idle Then
                Return MotionColors.DisarmedBackgroundBrush
            ElseIf TypeOf (BackingMotor.State) Is PercentJogStopped Or _
            TypeOf (BackingMotor.State) Is MotionBase Or _
            TypeOf (BackingMotor.State) Is MoveToPositionBase Then
                Return MotionColors.ActiveLightBackgroundBrush
            ElseIf TypeOf (BackingMotor.State) Is Running Then
                Return MotionColors.ActiveBackgroundBrush
            ElseIf TypeOf (BackingMotor.State) Is MovementLoaded Then
                Return MotionColors.ArmedBackgroundBrush
            ElseIf TypeOf (BackingMotor.State) Is Inactive Then
                Return MotionColors.SleepBackgroundBrush
            Else
                Return MotionColors.DisarmedBackgroundBrush
            End If
        End Get
    End Property

    Public ReadOnly Property ForwardPositionLabel() As String
        Get
            ' Combines the motor's direction label with fixed text and is refreshed when FwdLabel
            ' changes. For example, a FwdLabel of Out gives "Max Out Position".
            Return String.Format("Max {0} Position", BackingMotor.FwdLabel)
        End Get
    End Property

    Public ReadOnly Property ReversePositionLabel() As String
        Get
            Return String.Format("Min {0} Position", BackingMotor.RevLabel)
        End Get
    End Property

    Public ReadOnly Property FwdLimStatus() As String
        Get
            ' Reports Soft when the hardware switch is clear but the position has reached the
            ' forward soft limit, compared with a 0.01 tolerance. For example, MaxForward 100,
            ' Value 100.5 and a clear switch give Soft. An activated switch always reports
            ' Activated, whatever the position.
            If BackingMotor.Faults.FwdLimitSwitch = Stagehand.SwitchState.Clear _
             And Doubles.IsGreaterThanOrEqualTo(BackingMotor.Position.Value, BackingMotor.Position.MaxForward, 0.01) Then
                Return "Soft"
            End If
            Return SwitchStateToText(BackingMotor.Faults.FwdLimitSwitch)
        End Get
    End Property

    Public ReadOnly Property RevLimStatus() As String
        Get
            ' Mirrors FwdLimStatus for the reverse side: a clear switch with Value at or below
            ' MinReverse reads Soft. For example, MinReverse 0 and Value -0.5 give Soft.
            If BackingMotor.Faults.RevLimitSwitch = Stagehand.SwitchState.Clear _
             And Doubles.IsLessThanOrEqualTo(BackingMotor.Position.Value, BackingMotor.Position.MinReverse, 0.01) Then
                Return "Soft"
            End If
            Return SwitchStateToText(BackingMotor.Faults.RevLimitSwitch)
        End Get
    End Property

    Private Function SwitchStateToText(ByVal state As Stagehand.SwitchState) As String
        ' Any switch value other than Clear or Activated maps to Unknown.
        If state = Stagehand.SwitchState.Clear Then
            Return "Clear"
        ElseIf state = Stagehand.SwitchState.Activated Then
            Return "Activated"
        End If
        Return "Unknown"
    End Function

    Public ReadOnly Property AlarmOnVisibility() As Visibility
        Get
            ' AlarmOnVisibility and AlarmOffVisibility are complementary, so exactly one of them
            ' is Visible for a given AlarmsDisabled value.
            If Not BackingMotor.LoadCell.AlarmsDisabled Then
                Return System.Windows.Visibility.Visible
            End If
            Return System.Windows.Visibility.Collapsed
        End Get
    End Property

    Public ReadOnly Property AlarmOffVisibility() As Visibility
        Get
            If BackingMotor.LoadCell.AlarmsDisabled = True Then
                Return System.Windows.Visibility.Visible
            End If
            Return System.Windows.Visibility.Collapsed
        End Get
    End Property

    Public ReadOnly Property AlarmUnknownVisibility() As Visibility
        Get
            If BackingMotor.LoadCell.AlarmsDisabled Then
                Return Visibility.Collapsed
            ElseIf Not BackingMotor.LoadCell.AlarmsDisabled Then
                Return Visibility.Collapsed
            End If
            Return Visibility.Visible
        End Get
    End Property

    Public ReadOnly Property StagehandFamily() As String
        Get
            ' Unknown reads as Sensing, and any family other than the three tested here reads as
            ' Pro.
            If BackingMotor.Drive.DriveFamily = Drive.DriveFamilyEnum.Unknown Then
                Return "Sensing"
            ElseIf BackingMotor.Drive.DriveFamily = Drive.DriveFamilyEnum.Undetectable Then
                Return "Undetectable"
            ElseIf BackingMotor.Drive.DriveFamily = Drive.DriveFamilyEnum.PowerFlex755 Then
                Return "Apprentice"
            End If
            Return "Pro"
        End Get
    End Property

    Public ReadOnly Property DriveFamily() As String
        Get
            ' Two families map to fixed series names and Undetectable maps to an empty string.
            ' Every other family, including Unknown, shows the drive's model number as reported.
            If BackingMotor.Drive.DriveFamily = Drive.DriveFamilyEnum.PowerFlex753 Then
                Return "A700 Series"
            ElseIf BackingMotor.Drive.DriveFamily = Drive.DriveFamilyEnum.PowerFlex755 Then
                Return "D700 Series"
            ElseIf BackingMotor.Drive.DriveFamily = Drive.DriveFamilyEnum.Undetectable Then
                Return ""
            ElseIf BackingMotor.Drive.DriveFamily = Drive.DriveFamilyEnum.Undetectable Then
                Return ""
            Else
                Return BackingMotor.Drive.DriveModelNumber
            End If
        End Get
    End Property

    Public ReadOnly Property DriveConfigVisible() As Visibility
        Get
            ' Drive configuration controls appear only once a drive is detected. The help
            ' properties below cover the case where no drive is detected.
            If BackingMotor.Drive.DriveDetected Then
                Return Visibility.Visible
            Else
                Return Visibility.Collapsed
            End If
        End Get
    End Property

    Public ReadOnly Property DriveResetButtonEnabled() As Boolean
        Get
            'Always enabled if a drive is detected
            If BackingMotor.Drive.DriveDetected Then
                Return True
            End If

            'If no drive is detected, this button has to be used to reset the motor,
            'so enable the button only if motor is faulted AND the reset method strobes the reset output
            If BackingMotor.ResetMethodEnum = DriveResetMethods.DriveResetMethodEnum.StrobeAux2 AndAlso BackingMotor.IsFaulted Then
                Return True
            End If

            Return False
        End Get
    End Property

    Public ReadOnly Property DriveConfigHelpVisible() As Visibility
        Get
            ' The help is shown only while connected, with no drive detected and a drive family
            ' other than Unknown. For example, a connected motor whose family is Undetectable
            ' shows it, and a disconnected one never does.
            If BackingMotor.Drive.DriveDetected Then
                Return Visibility.Collapsed
            ElseIf Not BackingMotor.Connection.Status = ConnectionState.Connected Then
                Return Visibility.Collapsed
            ElseIf BackingMotor.Drive.DriveFamily = Drive.DriveFamilyEnum.Unknown Then
                Return Visibility.Collapsed
            Else
                Return Visibility.Visible
            End If
        End Get
    End Property

    Public ReadOnly Property DriveConfigHelpURLVisible() As Visibility
        Get
            ' Uses the same conditions as DriveConfigHelpVisible, but is also hidden on major
            ' hardware version 1, which gets the explanatory text instead.
            If BackingMotor.HardwareInfo.MajorHardwareVersion = 1 Then
                Return Visibility.Collapsed
            ElseIf BackingMotor.Drive.DriveDetected Then
                Return Visibility.Collapsed
            ElseIf Not BackingMotor.Connection.Status = ConnectionState.Connected Then
                Return Visibility.Collapsed
            ElseIf BackingMotor.Drive.DriveFamily = Drive.DriveFamilyEnum.Unknown Then
                Return Visibility.Collapsed
            Else
                Return Visibility.Visible
            End If
        End Get
    End Property

    Public ReadOnly Property DriveConfigHelpText() As String
        Get
            ' Unknown yields empty text, and version 1 hardware gets the unsupported message
            ' before the configuration advice is reached. The text itself does not check
            ' DriveDetected or the connection; DriveConfigHelpVisible decides whether it is shown.
            If BackingMotor.Drive.DriveFamily = Drive.DriveFamilyEnum.Unknown Then
                Return ""
            ElseIf BackingMotor.HardwareInfo.MajorHardwareVersion = 1 Then
                Return "Drive communication not supported on the Stagehand Classic hardware."
            End If
            Return "An undetectable drive could result from a communication configuration error." &
                    ControlChars.NewLine + "For Stagehand Pro set parameter Pr.332 to 384" & ControlChars.NewLine & "For Stagehand Apprentice set parameter Pr.118 to 384"
        End Get
    End Property

    Public ReadOnly Property HasDrive() As Visibility

        Get
            ' Drive details are visible for any family except Undetectable and Unknown. They are
            ' refreshed when DriveModelNumber changes.
            If BackingMotor.Drive.DriveFamily = Drive.DriveFamilyEnum.Undetectable Then
                Return Visibility.Collapsed
            ElseIf BackingMotor.Drive.DriveFamily = Drive.DriveFamilyEnum.Unknown Then
                Return Visibility.Collapsed
            Else
                Return Visibility.Visible
            End If

        End Get

    End Property

    Public ReadOnly Property IsLoadCellAttached() As Boolean
        Get
            Return BackingMotor.LoadCell.IsConnected
        End Get
    End Property

    Public ReadOnly Property IsLoadCellInfoVisible() As Visibility
        Get
            ' Follows the load cell's IsConnected flag and is refreshed together with
            ' IsLoadCellAttached.
            If IsLoadCellAttached Then
                Return Visibility.Visible
            End If
            Return Visibility.Collapsed
        End Get
    End Property

    Property ParentGroupVm() As MotorGroupVM
        Get
            ' The parent is kept in the base class's _parentVm. The getter casts it back to
            ' MotorGroupVM, so it returns Nothing when the motor is ungrouped.
            Return CType(_parentVm, MotorGroupVM)
        End Get
        Set(ByVal Value As MotorGroupVM)
            If Not _parentVm = Value Then
                ParentVm = Value 'Set ParentVm private variable in base class.
                NotifyPropertyChanged("ParentGroupVm")
            End If
        End Set
    End Property

    Public ReadOnly Property SpikeValueText() As String
        Get
            ' Shows the short unit word for the position units and is refreshed when Units
            ' changes.
            Return String.Format("Value ({0})", Position.ConvertEnumToSmallWord(BackingMotor.Position.Units))
        End Get
    End Property

    ''' <summary>
    ''' Rather than exposing GroupStatus itself, return a meaningful status string.
    ''' </summary>
    Public ReadOnly Property GroupStatus() As String
        Get
            ' Codes 0 to 7 map to fixed text. For example, GroupStatus 3 reads "Failed To
            ' Receive", and any other value, such as 8, reads as an empty string.
            If _backingMotor.GroupStatus = 0 Then
                Return "Group Ok"
            ElseIf _backingMotor.GroupStatus = 1 Then
                Return "Group Timeout"
            ElseIf _backingMotor.GroupStatus = 2 Then
                Return "Failed To Send"
            ElseIf _backingMotor.GroupStatus = 3 Then
                Return "Failed To Receive"
            ElseIf _backingMotor.GroupStatus = 4 Then
                Return "I Faulted"
            ElseIf _backingMotor.GroupStatus = 5 Then
                Return "Group Faulted"
            ElseIf _backingMotor.GroupStatus = 6 Then
                Return "Position Error"
            ElseIf _backingMotor.GroupStatus = 7 Then
                Return "Switchboard Timeout"
            Else
                Return ""
            End If
        End Get
    End Property

    Public Property SoftStopTime() As String
        Get
            ' Formatted with a thousands separator and one decimal place. For example, 1234.56
            ' displays as 1,234.6 and 0 displays as 0.0.
            Return Format(_backingMotor.SoftStopTime, "###,###,##0.0")
        End Get
        <AuthorizationAspect(permissionName:="Soft Stop Time")>
        Set(ByVal value As String)
            Dim val As Double
            ' Text that does not parse as a Double is ignored without error. A value within 0.001
            ' of the current one is treated as unchanged, so neither the write nor the
            ' notification happens.
            If Double.TryParse(value, val) Then
                If Not Doubles.AreEqual(val, _backingMotor.SoftStopTime, 0.001) Then
                    _backingMotor.SoftStopTime = val
                    NotifyPropertyChanged("SoftStopTime")
                End If
            End If
        End Set
    End Property

#Region " Advanced Status "

    Public ReadOnly Property LegacyAdvancedStatusVisibility() As Visibility
        Get
            Dim answer As Visibility
            ' The two advanced status panels split on major hardware version 6. Version 5 shows
            ' the legacy panel, version 6 and above show the V6 panel, and exactly one of them is
            ' visible.
            If _backingMotor.HardwareInfo.MajorHardwareVersion < 6 Then
                answer = Visibility.Visible
            Else
                answer = Visibility.Collapsed
            End If
            Return answer
        End Get
    End Property

    Public ReadOnly Property V6AdvancedStatusVisibility() As Visibility
        Get
            Dim answer As Visibility
            If _backingMotor.HardwareInfo.MajorHardwareVersion >= 6 Then
                answer = Visibility.Visible
            Else
                answer = Visibility.Collapsed
            End If
            Return answer
        End Get
    End Property

    Public ReadOnly Property SimulationHardwareVersions() As List(Of String)
        Get
            ' The same list instance is returned on each read. It is filled once in the
            ' constructor.
            Return _simulationHardwareVersions
        End Get
    End Property

    Public Property SelectedSimulationHardwareVersion() As String
        Get
            Return _selectedSimulationHardwareVersion
        End Get
        <AuthorizationAspect(permissionName:="Selected Simulation Hardware Version")>
        Set(ByVal value As String)
            ' Only a real change writes back to the motor, so reselecting the current entry does
            ' not trigger a reconnect.
            If Not _selectedSimulationHardwareVersion = value Then
                _selectedSimulationHardwareVersion = value
                NotifyPropertyChanged("SelectedSimulationHardwareVersion")
                UpdateBackingMotorSimulationVersion()
            End If
        End Set
    End Property

    Public ReadOnly Property IsZeroSpeedBrakeRelease() As String
        Get
            ' The text and the icon both follow IsZeroSpeedBrakeRelease and are refreshed from the
            ' backing property of the same name.
            If BackingMotor.IsZeroSpeedBrakeRelease Then
                Return "Released"
            End If
            Return "Engaged"
        End Get
    End Property

    Public ReadOnly Property ZeroSpeedBrakeReleaseIconVisibility() As Visibility
        Get
            If BackingMotor.IsZeroSpeedBrakeRelease Then
                Return Visibility.Visible
            End If
            Return Visibility.Collapsed
        End Get
    End Property

    Private Sub UpdateBackingMotorSimulationVersion()
        ' Any selection other than the asymmetric text, including Nothing, writes the symmetric
        ' hardware version.
        If SelectedSimulationHardwareVersion = ASYMMETRIC_RAMPS_STR Then
            _backingMotor.SimulatingHardwareVersion = StagehandHardwareInfo.ASYMMETRIC_ACCEL_DECEL_HARDWARE_VERSION
        Else
            _backingMotor.SimulatingHardwareVersion = StagehandHardwareInfo.SYMMETRIC_ACCEL_DECEL_HARDWARE_VERSION
        End If

        'Simulation hardware version only takes effect upon a connection, so after the hardware version is
        'changed, disconnect the instrument if it is simulating, alter the simulation hardware version and reconnect
        If _backingMotor.IsSimulating Then
            ' A motor that is not simulating keeps its connection and only records the new
            ' version. For a simulating motor, the version is written before Connect runs, so the
            ' reconnect picks it up.
            _backingMotor.Connection.Disconnect()
            _backingMotor.IsSimulating = False
            ActivityLog.LogInfo(Me, "Changing hardware simulation version")
            _backingMotor.IsSimulating = True
            _backingMotor.Connection.Connect()
        End If
    End Sub

#End Region

#Region " Spike "

    Public Overrides Sub AddNewSpike(ByVal newName As String, Optional ByVal spikePosition As Double = Double.NaN)
        ' NaN is the sentinel for "no position given", so the spike is placed at the motor's
        ' current position. No SpikeVM is created here: adding to the backing collection raises
        ' CollectionChanged, and SpikesCollectionChanged wraps the spike. Adding to Spikes here as
        ' well would list the spike twice.
        If Double.IsNaN(spikePosition) Then
            spikePosition = BackingMotor.Position.Value
        End If
        BackingMotor.Spikes.Add(New Spike(newName, spikePosition))
    End Sub

#End Region

    Public Overrides Function AddToSequenceStep(ByVal sequenceStepVM As SequenceStepVM) As IAddableToSequenceStep
        'If this motor is part of a group the group itself will be added to the sequence step rather than the motor
        If ParentGroupVm IsNot Nothing Then
            ' Locked and unlocked groups add different movement kinds. The returned view model
            ' tells the caller which item was actually added to the step: the group when the motor
            ' is grouped, otherwise this motor.
            If ParentGroupVm.BackingMotorGroup.IsLocked Then
                sequenceStepVM.BackingSequenceStep.AddNewLockedGroupMovement(ParentGroupVm.BackingMotorGroup)
            Else
                sequenceStepVM.BackingSequenceStep.AddNewGroupMovement(ParentGroupVm.BackingMotorGroup)
            End If
            Return ParentGroupVm
        Else
            sequenceStepVM.BackingSequenceStep.AddNewMotorMovement(BackingMotor)
            Return Me
        End If
    End Function

    Private Sub PopulateSpikesFromBackingMotor()
        ' Each SpikeVM shares the motor's Position and uses the motor as its motion parameter
        ' provider. SpikesCollectionChanged builds new entries the same way.
        For Each motorSpike As Spike In BackingMotor.Spikes
            Spikes.Add(New SpikeVM(motorSpike, BackingMotor.Position, CType(BackingMotor, IMotionParameterProvider)))
        Next
    End Sub

    ''' <summary>
    ''' Only the new inclusion state picks the opacity; oldValue is not read. StateColorBrush picks
    ''' up this opacity the next time it is evaluated.
    ''' </summary>
    Protected Overrides Sub OnIsIncludedInFilterChanged(ByVal oldValue As Boolean, ByVal newValue As Boolean)
        'Set the scenery object opacity based on whether or not it is included in the filter.
        If newValue Then
            Scenery.Opacity = SceneryViewModel.VISIBLE_OPACITY
        Else
            Scenery.Opacity = SceneryViewModel.HIDDEN_OPACITY
        End If
    End Sub

    Public ReadOnly Property IsRunning() As Object
        Get
            ' Returned as Object, a boxed Boolean, for binding. IsRunning, IsNotRunning and IsIdle
            ' are refreshed only when State changes.
            Return _backingMotor.IsRunning
        End Get
    End Property

    Public ReadOnly Property IsNotRunning() As Object
        Get
            Return Not _backingMotor.IsRunning
        End Get
    End Property

    Public ReadOnly Property IsIdle As Object
        Get
            Return _backingMotor.IsIdle
        End Get
    End Property

    ''' <summary>
    ''' This method is overloaded so motors can be dragged and dropped onto each other to add them to a group or change motors in a group.
    ''' </summary>
    ''' <param name="e"></param>
    Public Overrides Sub OnDrop(ByVal e As System.Windows.DragEventArgs)
        ' The base handler runs first. This override then acts only on a MotorVM payload stored
        ' under ADDABLE_TO_SEQUENCE_STEP_TYPE and leaves any other payload unhandled.
        MyBase.OnDrop(e)

        Dim droppedData As Object

        droppedData = e.Data.GetData(ADDABLE_TO_SEQUENCE_STEP_TYPE)

        If droppedData IsNot Nothing Then
            Dim droppedMotor As MotorVM = TryCast(droppedData, MotorVM)

            ' A drop onto itself is detected by comparing backing motors by reference, and it is
            ' marked handled without creating a group. Otherwise, when this motor is ungrouped,
            ' ParentGroupVm is Nothing and the command receives Nothing as the group.
            If droppedMotor IsNot Nothing Then
                'Do nothing if the motor was dropped onto itself
                If (droppedMotor.BackingMotor Is BackingMotor) Then
                    e.Handled = True
                    Exit Sub
                End If

                'Add the motors in the same group
                Call (New AddOrCreateGroupCommand).Execute(New AddOrCreateGroupCommandParameter With {.Sender = Me, .Group = ParentGroupVm, .Motors = New List(Of MotorVM) From {droppedMotor}})
                e.Handled = True
            End If
        End If
    End Sub

    Private Function GetADispatcher() As System.Windows.Threading.Dispatcher
        ' Prefers the application dispatcher. If there is none, CurrentDispatcher returns the
        ' calling thread's dispatcher, creating one for that thread if needed.
        If My.Application IsNot Nothing Then
            Return My.Application.Dispatcher
        End If
        Return System.Windows.Threading.Dispatcher.CurrentDispatcher
    End Function

    ''' <summary>
    ''' This handles all property changes on the backing motor object.
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks>Some of these forwarding of property change may be redundant.</remarks>
    Private Sub HandleBackingMotorPropertyChanged(ByVal sender As Object, ByVal e As PropertyChangedEventArgs)
        ' Each block maps a source property name to the view model properties that read it. One
        ' source can refresh several properties, and several sources can refresh one; for example,
        ' FwdLimStatus depends on Value, MaxForward and FwdLimitSwitch. When adding a derived
        ' property, add a block here for each input it reads, or bindings to it will not update.
        If e.PropertyName = "IsZeroSpeedBrakeRelease" Then
            NotifyPropertyChanged("IsZeroSpeedBrakeRelease")
        End If
        If e.PropertyName = "IsZeroSpeedBrakeRelease" Then
            NotifyPropertyChanged("ZeroSpeedBrakeReleaseIconVisibility")
        End If
        ' Value comes from Position and feeds both soft-limit checks, so both statuses are
        ' refreshed.
        If e.PropertyName = "Value" Then
            NotifyPropertyChanged("FwdLimStatus")
        End If
        If e.PropertyName = "Value" Then
            NotifyPropertyChanged("RevLimStatus")
        End If
        If e.PropertyName = "MaxForward" Then
            NotifyPropertyChanged("FwdLimStatus")
        End If
        If e.PropertyName = "MinReverse" Then
            NotifyPropertyChanged("RevLimStatus")
        End If
        If e.PropertyName = "Units" Then
            NotifyPropertyChanged("SpikeValueText")
        End If
        If e.PropertyName = "FwdLimitSwitch" Then
            NotifyPropertyChanged("FwdLimStatus")
        End If
        If e.PropertyName = "RevLimitSwitch" Then
            NotifyPropertyChanged("RevLimStatus")
        End If
        ' A State change refreshes everything derived from the state type, including
        ' DriveResetButtonEnabled. That property also reads IsFaulted, which reaches the view only
        ' through this refresh.
        If e.PropertyName = "State" Then
            NotifyPropertyChanged("StagehandStateIconStyle")
        End If
        If e.PropertyName = "State" Then
            NotifyPropertyChanged("StagehandStateDescription")
        End If
        If e.PropertyName = "State" Then
            NotifyPropertyChanged("StateColorBrush")
        End If
        If e.PropertyName = "State" Then
            NotifyPropertyChanged("StateColor")
        End If
        If e.PropertyName = "State" Then
            NotifyPropertyChanged("StateBorderColor")
        End If
        If e.PropertyName = "State" Then
            NotifyPropertyChanged("DriveResetButtonEnabled")
        End If
        If e.PropertyName = "State" Then
            NotifyPropertyChanged("IsRunning")
        End If
        If e.PropertyName = "State" Then
            NotifyPropertyChanged("IsNotRunning")
        End If
        If e.PropertyName = "State" Then
            NotifyPropertyChanged("IsIdle")
        End If
        If e.PropertyName = "FwdLabel" Then
            NotifyPropertyChanged("ForwardPositionLabel")
        End If
        If e.PropertyName = "RevLabel" Then
            NotifyPropertyChanged("ReversePositionLabel")
        End If
        If e.PropertyName = "GroupStatus" Then
            NotifyPropertyChanged("GroupStatus")
        End If
        ' HasDrive and DriveFamily read the family as well as the model number, so both source
        ' names refresh them.
        If e.PropertyName = "DriveModelNumber" Then
            NotifyPropertyChanged("HasDrive")
        End If
        If e.PropertyName = "DriveModelNumber" Then
            NotifyPropertyChanged("DriveFamily")
        End If
        If e.PropertyName = "DriveFamily" Then
            NotifyPropertyChanged("StagehandFamily")
        End If
        If e.PropertyName = "DriveFamily" Then
            NotifyPropertyChanged("DriveFamily")
        End If
        If e.PropertyName = "DriveFamily" Then
            NotifyPropertyChanged("DriveConfigHelpText")
        End If
        If e.PropertyName = "DriveFamily" Then
            NotifyPropertyChanged("DriveConfigHelpVisible")
        End If
        If e.PropertyName = "DriveFamily" Then
            NotifyPropertyChanged("DriveConfigHelpURLVisible")
        End If
        If e.PropertyName = "DriveDetected" Then
            NotifyPropertyChanged("DriveConfigVisible")
        End If
        If e.PropertyName = "DriveDetected" Then
            NotifyPropertyChanged("DriveConfigHelpVisible")
        End If
        If e.PropertyName = "DriveDetected" Then
            NotifyPropertyChanged("DriveConfigHelpURLVisible")
        End If
        If e.PropertyName = "DriveDetected" Then
            NotifyPropertyChanged("DriveConfigHelpText")
        End If
        If e.PropertyName = "DriveDetected" Then
            NotifyPropertyChanged("DriveResetButtonEnabled")
        End If
        ' Status is expected from Connection, but any source raising that name triggers these
        ' refreshes.
        If e.PropertyName = "Status" Then
            NotifyPropertyChanged("DriveConfigHelpText")
        End If
        If e.PropertyName = "Status" Then
            NotifyPropertyChanged("DriveConfigHelpVisible")
        End If
        If e.PropertyName = "Status" Then
            NotifyPropertyChanged("DriveConfigHelpURLVisible")
        End If
        If e.PropertyName = "ResetMethodEnum" Then
            NotifyPropertyChanged("DriveResetButtonEnabled")
        End If
        ' A hardware info change can move the major version across 6, so both advanced status
        ' panels are refreshed.
        If e.PropertyName = "HardwareInfo" Then
            NotifyPropertyChanged("V6AdvancedStatusVisibility")
        End If
        If e.PropertyName = "HardwareInfo" Then
            NotifyPropertyChanged("LegacyAdvancedStatusVisibility")
        End If
        If e.PropertyName = "AlarmsDisabled" Then
            NotifyPropertyChanged("AlarmOnVisibility")
        End If
        If e.PropertyName = "AlarmsDisabled" Then
            NotifyPropertyChanged("AlarmOffVisibility")
        End If
        If e.PropertyName = "AlarmsDisabled" Then
            NotifyPropertyChanged("AlarmUnknownVisibility")
        End If
        ' IsConnected is expected from the load cell, but any source raising that name refreshes
        ' both load cell properties.
        If e.PropertyName = "IsConnected" Then
            NotifyPropertyChanged("IsLoadCellAttached")
        End If
        If e.PropertyName = "IsConnected" Then
            NotifyPropertyChanged("IsLoadCellInfoVisible")
        End If
    End Sub

    ''' <summary>
    ''' Keeps the inherited Spikes list in step with BackingMotor.Spikes for add, remove and reset
    ''' notifications.
    ''' </summary>
    Private Sub SpikesCollectionChanged(sender As Object, e As NotifyCollectionChangedEventArgs)
        ' Added backing spikes are wrapped and appended in the order they arrive.
        If e.Action = NotifyCollectionChangedAction.Add Then
            For Each theObject In e.NewItems
                Spikes.Add(New SpikeVM(CType(theObject, Spike), BackingMotor.Position, CType(BackingMotor, IMotionParameterProvider)))
            Next
        End If

        If e.Action = NotifyCollectionChangedAction.Remove Then
            ' Matching is by BackingSpike reference against the removed items. ToList takes a
            ' snapshot first, because removing from Spikes while the query enumerates it would
            ' change the collection during enumeration.
            Dim toRemove = From vm In Spikes Where e.OldItems.Contains(vm.BackingSpike)
            For Each sVM In toRemove.ToList()
                Spikes.Remove(sVM)
            Next
        End If

        If e.Action = NotifyCollectionChangedAction.Reset Then
            ' A reset of the backing collection empties the wrapper list.
            Spikes.Clear()
        End If
    End Sub

End Class

End Namespace
