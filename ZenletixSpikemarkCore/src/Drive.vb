' Represents one motor drive as a bindable object and runs its communication through a state
' machine. The constructor builds one state instance per registered DriveStateEnum value and
' stores them in a dictionary. Public operations such as DetectDrive, Reset, ReadParameters and
' WriteParameters are forwarded to whichever of those states is current. Thirteen fixed
' DriveParameter settings are built from register offset, conversion and maximum constants, and
' their dirty flags roll up into the drive's own IsDirty until ParametersSaved clears them all. A
' separate parameter set loaded from XML lives in an observable collection synchronized for WPF
' bindings, and outgoing network messages go through the delegate passed to the constructor.
Imports Zenletix.SpikemarkCore.Movements
Imports Zenletix.SpikemarkCore.DriveStates
Imports System.ComponentModel
Imports System.Collections.ObjectModel
Imports System.IO
Imports System.Xml
Imports System.Windows.Data

Public Class Drive
	Inherits PersistableComponent

	'Variables--------------------------------------------------------------------------------------------------------------------------------
	Private _loggingMovement As MotorMovement
	Private _FaultHistory As List(Of DriveFaults)
	''' <summary>
	''' Stays Nothing until LogStats first runs, which replaces it with a new empty list on every
	''' call.
	''' </summary>
	Private _LoggedStats As List(Of DriveStats)

	'Drive Settings
	Private _BaseFrequency As DriveParameter
	''' <summary>
	''' These settings are assigned only in the constructor and never replaced, so the
	''' IsDirtyChanged handlers attached there stay valid for the drive's lifetime.
	''' </summary>
	Private _Current As DriveParameter
	Private _Capacity As DriveParameter
	Private _Poles As DriveParameter
	Private _Voltage As DriveParameter
	Private _MotorFrequency As DriveParameter
	Private _GainFrequency As DriveParameter
	Private _EncoderResolution As DriveParameter
	Private _OverspeedDetection As DriveParameter
	Private _PLC As DriveParameter
	Private _ControlMethod As DriveParameter
	Private _C4 As DriveParameter
	Private _BrakeReleaseCurrent As DriveParameter

	'states
	Private _state As DriveStates.BaseDriveState
	''' <summary>
	''' IsDriveIdle and IsDriveIdleAndE800 compare State against the Idle entry by reference, so
	''' states should be taken from this dictionary rather than newly constructed.
	''' </summary>
	Private _states As Dictionary(Of DriveStateEnum, BaseDriveState)

	''' <summary>
	''' Callback shape supplied by the owner; IssueNetworkRequest passes each message string
	''' straight to it.
	''' </summary>
	Public Delegate Sub IssueRequest(ByVal msg As String)
	Dim _messageDelegate As IssueRequest

	'driveFamily
	Private _driveFamily As DriveFamilyEnum = DriveFamilyEnum.Undetectable
	Private _driveModelNumber As String = ""
	Private _faultMessage As String = ""

	Private _isAutoTuning As Boolean
	Private _autotuneStatus As String

	''' <summary>
	''' Last live readings; their setters ignore changes that Doubles.AreEqual considers equal
	''' within 0.001.
	''' </summary>
	Private _liveCurrent As Double = 0.0
	Private _liveFrequency As Double = 0.0
	Private _liveVoltage As Double = 0.0

	''' <summary>
	''' Public field filled once by InitDriveErrors, mapping numeric fault codes to display text.
	''' </summary>
	Public DriveErrors As Dictionary(Of Integer, String)

	''' <summary>
	''' Holds parameters loaded by LoadParameterSet, separate from the thirteen fixed settings;
	''' WriteParamSetToDrive does nothing while it is empty.
	''' </summary>
	Dim _paramSet As ObservableCollection(Of DriveParameter) = Nothing
	''' <summary>
	''' Lock object registered with WPF collection synchronization for _paramSet; it has to remain
	''' the same instance for the collection's lifetime.
	''' </summary>
	Private ReadOnly _paramSetListLock As New Object()

	'Methods----------------------------------
	Public Sub New(ByVal messageDelegate As IssueRequest)
		' Kept for IssueNetworkRequest, which invokes it for every outgoing message.
		_messageDelegate = messageDelegate

		'initialize an observable collection of drive parameters for the GUI to bind to
		_paramSet = New ObservableCollection(Of DriveParameter)()

		' Lets WPF bindings read _paramSet while it is changed from another thread, as long as
		' that thread holds _paramSetListLock, which the bindings also take when they read.
		BindingOperations.EnableCollectionSynchronization(_paramSet, _paramSetListLock)


		' Must run before the State assignment below, because States is empty until this fills the
		' dictionary, and the State setter raises IsDriveIdle, whose getter indexes States.
		InitializeDriveStates()

		InitDriveErrors()
		' Starts with an empty history, whereas LoggedStats is left Nothing here.
		FaultHistory = New List(Of DriveFaults)

		'All Drives begin by detecting the drive
		State = States(DriveStateEnum.BeginDetectDrive)

		'Drive can't Move if any required values have not been filled in.  Drives will not have base freq and current filled in until they are detected.

		_BaseFrequency = New DriveParameter(MitsubishiModbusOffsets.BASE_FREQUENCY, MitsubishiConversions.BASE_FREQUENCY_CONVERSION, MitsubishiMax.BASE_FREQUENCY_MAX, 0.0)
		_Current = New DriveParameter(MitsubishiModbusOffsets.RATED_CURRENT, MitsubishiConversions.RATED_CURRENT_CONVERSION, MitsubishiMax.RATED_CURRENT_MAX, 0.0)
		_Capacity = New DriveParameter(MitsubishiModbusOffsets.MOTOR_CAPACITY, MitsubishiConversions.MOTOR_CAPACITY_CONVERSION, MitsubishiMax.MOTOR_CAPACITY_MAX, 0.0)
		' Poles, encoder pulses, overspeed detection, PLC function, control method and brake
		' release current take their offsets from the A800 offset table; the others use the common
		' one.
		_Poles = New DriveParameter(MitsubishiModbusOffsetsA800.MOTOR_POLES, MitsubishiConversions.POLES_CONVERSION, MitsubishiMax.POLES_MAX, 0.0)
		_Voltage = New DriveParameter(MitsubishiModbusOffsets.RATED_VOLTAGE, MitsubishiConversions.RATED_VOLTAGE_CONVERSION, MitsubishiMax.RATED_VOLTAGE_MAX, 0.0)
		_MotorFrequency = New DriveParameter(MitsubishiModbusOffsets.RATED_FREQUENCY, MitsubishiConversions.RATED_FREQUENCY_CONVERSION, MitsubishiMax.RATED_FREQUENCY_MAX, 0.0)
		_GainFrequency = New DriveParameter(MitsubishiModbusOffsets.TERMINAL_2_FREQUENCY, MitsubishiConversions.TERMINAL_2_FREQUENCY_CONVERSION, MitsubishiMax.TERMINAL_2_FREQUENCY_MAX, 0.0)
		_EncoderResolution = New DriveParameter(MitsubishiModbusOffsetsA800.ENCODER_PULSES, MitsubishiConversions.ENCODER_PULSES_CONVERSION, MitsubishiMax.ENCODER_PULSES_MAX, 0.0)
		_OverspeedDetection = New DriveParameter(MitsubishiModbusOffsetsA800.OVERSPEED_DETECTION, MitsubishiConversions.OVERSPEED_DETECTION_CONVERSION, MitsubishiMax.OVERSPEED_DETECTION_MAX, 0.0)
		_PLC = New DriveParameter(MitsubishiModbusOffsetsA800.PLC_FUNCTION, MitsubishiConversions.PLC_CONVERSION, MitsubishiMax.PLC_MAX, 0.0)
		_ControlMethod = New DriveParameter(MitsubishiModbusOffsetsA800.CONTROL_METHOD, MitsubishiConversions.CONTROL_METHOD_CONVERSION, MitsubishiMax.CONTROL_METHOD_MAX, 0.0)
		_C4 = New DriveParameter(MitsubishiModbusOffsets.TERMINAL_2_FREQUENCY_GAIN, MitsubishiConversions.TERMINAL_2_GAIN_CONVERSION, MitsubishiMax.TERMINAL_2_GAIN_MAX, 0.0)
		' Brake release current reuses the PLC_PARAM conversion and maximum rather than a pair of
		' its own.
		_BrakeReleaseCurrent = New DriveParameter(MitsubishiModbusOffsetsA800.BRAKE_RELEASE_CURRENT, MitsubishiConversions.PLC_PARAM_CONVERSION, MitsubishiMax.PLC_PARAM_MAX, 0.0)

		' Attached through the read-only properties, so these lines must follow the assignments
		' above; any child becoming dirty marks the whole drive dirty through HandleDirtyChildren.
		AddHandler BaseFrequency.IsDirtyChanged, AddressOf HandleDirtyChildren
		AddHandler Current.IsDirtyChanged, AddressOf HandleDirtyChildren
		AddHandler Capacity.IsDirtyChanged, AddressOf HandleDirtyChildren
		AddHandler Poles.IsDirtyChanged, AddressOf HandleDirtyChildren
		AddHandler Voltage.IsDirtyChanged, AddressOf HandleDirtyChildren
		AddHandler MotorFrequency.IsDirtyChanged, AddressOf HandleDirtyChildren
		AddHandler GainFrequency.IsDirtyChanged, AddressOf HandleDirtyChildren
		AddHandler EncoderResolution.IsDirtyChanged, AddressOf HandleDirtyChildren
		AddHandler OverspeedDetection.IsDirtyChanged, AddressOf HandleDirtyChildren
		AddHandler PLC.IsDirtyChanged, AddressOf HandleDirtyChildren
		AddHandler ControlMethod.IsDirtyChanged, AddressOf HandleDirtyChildren
		AddHandler C4.IsDirtyChanged, AddressOf HandleDirtyChildren
		AddHandler BrakeReleaseCurrent.IsDirtyChanged, AddressOf HandleDirtyChildren

	End Sub

	''' <summary>
	''' Only ever raises the drive's flag: a child turning clean leaves IsDirty unchanged, so
	''' clearing is left to ParametersSaved. The sender must implement IPersistable or DirectCast
	''' throws InvalidCastException.
	''' </summary>
	Private Sub HandleDirtyChildren(ByVal sender As Object)
		If DirectCast(sender, IPersistable).IsDirty Then
			IsDirty = True
		End If
	End Sub

	Public Property LoggingMovement() As MotorMovement
		Get
			Return _loggingMovement
		End Get

		Set(ByVal value As MotorMovement)
			' Detaching from the old movement first keeps a single subscription; reassigning the
			' same movement removes and re-adds the handler, so it still fires once per change.
			If _loggingMovement IsNot Nothing Then
				RemoveHandler _loggingMovement.StateChanged, AddressOf HandleLoggingMoveStateChanged
			End If

			_loggingMovement = value

			If _loggingMovement IsNot Nothing Then
				AddHandler _loggingMovement.StateChanged, AddressOf HandleLoggingMoveStateChanged
			End If
		End Set
	End Property
	Public Property FaultHistory() As List(Of DriveFaults)
		Get
			Return _FaultHistory
		End Get

		Set(ByVal value As List(Of DriveFaults))
			_FaultHistory = value
		End Set
	End Property

	Public Property LoggedStats() As List(Of DriveStats)
		Get
			Return _LoggedStats
		End Get

		Set(ByVal value As List(Of DriveStats))
			_LoggedStats = value
		End Set
	End Property

	Public ReadOnly Property BaseFrequency() As DriveParameter
		Get
			Return _BaseFrequency
		End Get
	End Property

	Public ReadOnly Property [Current]() As DriveParameter
		Get
			Return _Current
		End Get
	End Property
	Public ReadOnly Property Capacity() As DriveParameter
		Get
			Return _Capacity
		End Get
	End Property
	Public ReadOnly Property Poles() As DriveParameter
		Get
			Return _Poles
		End Get
	End Property
	Public ReadOnly Property Voltage() As DriveParameter
		Get
			Return _Voltage
		End Get
	End Property
	Public ReadOnly Property MotorFrequency() As DriveParameter
		Get
			Return _MotorFrequency
		End Get
	End Property
	Public ReadOnly Property GainFrequency() As DriveParameter
		Get
			Return _GainFrequency
		End Get
	End Property
	Public ReadOnly Property EncoderResolution() As DriveParameter
		Get
			Return _EncoderResolution
		End Get
	End Property
	Public ReadOnly Property OverspeedDetection() As DriveParameter
		Get
			Return _OverspeedDetection
		End Get
	End Property
	Public ReadOnly Property PLC() As DriveParameter
		Get
			Return _PLC
		End Get
	End Property
	Public ReadOnly Property ControlMethod() As DriveParameter
		Get
			Return _ControlMethod
		End Get
	End Property
	Public ReadOnly Property C4() As DriveParameter
		Get
			Return _C4
		End Get
	End Property
	Public ReadOnly Property BrakeReleaseCurrent() As DriveParameter
		Get
			Return _BrakeReleaseCurrent
		End Get
	End Property

	Public Property State() As DriveStates.BaseDriveState
		Get
			Return _state
		End Get

		Set(ByVal value As DriveStates.BaseDriveState)
			' Reference comparison, so assigning the state that is already current raises nothing.
			' IsDriveIdle and IsDriveIdleAndE800 are notified too because their getters depend on
			' State.
			If Not _state Is value Then
				_state = value
				NotifyPropertyChanged("State")
				NotifyPropertyChanged("IsDriveIdle")
				NotifyPropertyChanged("IsDriveIdleAndE800")
			End If

		End Set
	End Property

	Public ReadOnly Property States() As Dictionary(Of DriveStateEnum, BaseDriveState)
		Get
			Return _states
		End Get
	End Property

	''' <summary>
	''' Each state object receives Me so it can reach this drive. Keys must be unique:
	''' Dictionary.Add throws ArgumentException on a repeated key, which would make the constructor
	''' fail.
	''' </summary>
	Private Sub InitializeDriveStates()
		_states = New Dictionary(Of DriveStateEnum, BaseDriveState)
		_states.Add(DriveStateEnum.Undetectable, New Undetectable(Me))
		_states.Add(DriveStateEnum.BeginDetectDrive, New BeginDetectDrive(Me))
		_states.Add(DriveStateEnum.EndDetectDrive, New EndDetectDrive(Me))
		_states.Add(DriveStateEnum.BeginDetectPoles, New BeginDetectPoles(Me))
		_states.Add(DriveStateEnum.EndDetectPoles, New EndDetectPoles(Me))
		_states.Add(DriveStateEnum.BeginDetectModel, New BeginDetectModel(Me))
		_states.Add(DriveStateEnum.EndDetectModel, New EndDetectModel(Me))
		_states.Add(DriveStateEnum.BeginDetectCapacity, New BeginDetectModelCapacity(Me))
		_states.Add(DriveStateEnum.EndDetectCapacity, New EndDetectModelCapacity(Me))
		_states.Add(DriveStateEnum.BeginDetectFaults, New BeginDetectFaults(Me))
		_states.Add(DriveStateEnum.EndDetectFaults, New EndDetectFaults(Me))
		_states.Add(DriveStateEnum.Idle, New Idle(Me))
		_states.Add(DriveStateEnum.BeginReset, New BeginReset(Me))
		_states.Add(DriveStateEnum.WaitForDriveReset, New WaitForDriveReset(Me))
		_states.Add(DriveStateEnum.EndReset, New EndReset(Me))
		_states.Add(DriveStateEnum.BeginParamClear, New BeginParameterClear(Me))
		_states.Add(DriveStateEnum.WaitForParamClear, New WaitForParameterClear(Me))
		_states.Add(DriveStateEnum.EndParamClear, New EndParameterClear(Me))
		_states.Add(DriveStateEnum.BeginWriteParamSet, New BeginWriteParamSet(Me))
		_states.Add(DriveStateEnum.EndWriteParamSet, New EndWriteParamSet(Me))

		'we must read parameters one at a time, because there's no method of modbus read parameter that allows
		'for reading a block of memory (in the same way that we can write a block of memory).  We have to read
		'each parameter, one at a time.  each parameter requires a separate read/write register.  Once the state
		'machine reads a parameter successfully, it transitions to the next parameter.  After the last parameter
		'is read, the drive state goes to Idle.
		_states.Add(DriveStateEnum.BeginReadBaseFrequency, New DriveStates.ParameterStates.BeginReadBaseFrequency(Me))
		' Each EndReadParameter names the state to go to after its read, giving the chain base
		' frequency, current, capacity, poles, voltage, motor frequency, gain frequency, encoder
		' PPR, overspeed detection, PLC, control method, C4, PLC param 1199, then Idle. Only the
		' last passes False as its third argument. Reordering a read means editing both its own
		' next-state argument and the one that points to it.
		_states.Add(DriveStateEnum.EndReadBaseFrequency, New DriveStates.ParameterStates.EndReadParameter(Me, DriveStateEnum.BeginReadCurrent, True))
		_states.Add(DriveStateEnum.BeginReadCurrent, New DriveStates.ParameterStates.BeginReadCurrent(Me))
		_states.Add(DriveStateEnum.EndReadCurrent, New DriveStates.ParameterStates.EndReadParameter(Me, DriveStateEnum.BeginReadCapacity, True))
		_states.Add(DriveStateEnum.BeginReadCapacity, New DriveStates.ParameterStates.BeginReadCapacity(Me))
		_states.Add(DriveStateEnum.EndReadCapacity, New DriveStates.ParameterStates.EndReadParameter(Me, DriveStateEnum.BeginReadPoles, True))
		_states.Add(DriveStateEnum.BeginReadPoles, New DriveStates.ParameterStates.BeginReadPoles(Me))
		_states.Add(DriveStateEnum.EndReadPoles, New DriveStates.ParameterStates.EndReadParameter(Me, DriveStateEnum.BeginReadVoltage, True))
		_states.Add(DriveStateEnum.BeginReadVoltage, New DriveStates.ParameterStates.BeginReadVoltage(Me))
		_states.Add(DriveStateEnum.EndReadVoltage, New DriveStates.ParameterStates.EndReadParameter(Me, DriveStateEnum.BeginReadMotorFrequency, True))
		_states.Add(DriveStateEnum.BeginReadMotorFrequency, New DriveStates.ParameterStates.BeginReadMotorFrequency(Me))
		_states.Add(DriveStateEnum.EndReadMotorFrequency, New DriveStates.ParameterStates.EndReadParameter(Me, DriveStateEnum.BeginReadGainFrequency, True))
		_states.Add(DriveStateEnum.BeginReadGainFrequency, New DriveStates.ParameterStates.BeginReadGainFrequency(Me))
		_states.Add(DriveStateEnum.EndReadGainFrequency, New DriveStates.ParameterStates.EndReadParameter(Me, DriveStateEnum.BeginReadEncoderPPR, True))
		_states.Add(DriveStateEnum.BeginReadEncoderPPR, New DriveStates.ParameterStates.BeginReadEncoderPPR(Me))
		_states.Add(DriveStateEnum.EndReadEncoderPPR, New DriveStates.ParameterStates.EndReadParameter(Me, DriveStateEnum.BeginReadOverspeedDetection, True))
		_states.Add(DriveStateEnum.BeginReadOverspeedDetection, New DriveStates.ParameterStates.BeginReadOverspeedDetection(Me))
		_states.Add(DriveStateEnum.EndReadOverspeedDetection, New DriveStates.ParameterStates.EndReadParameter(Me, DriveStateEnum.BeginReadPLC, True))
		_states.Add(DriveStateEnum.BeginReadPLC, New DriveStates.ParameterStates.BeginReadPLC(Me))
		_states.Add(DriveStateEnum.EndReadPLC, New DriveStates.ParameterStates.EndReadParameter(Me, DriveStateEnum.BeginReadControlMethod, True))
		_states.Add(DriveStateEnum.BeginReadControlMethod, New DriveStates.ParameterStates.BeginReadControlMethod(Me))
		' Control method leads straight to C4; the SpeedGainMax pair in DriveStateEnum has no
		' entry in States.
		_states.Add(DriveStateEnum.EndReadControlMethod, New DriveStates.ParameterStates.EndReadParameter(Me, DriveStateEnum.BeginReadC4, True))
		_states.Add(DriveStateEnum.BeginReadC4, New DriveStates.ParameterStates.BeginReadC4(Me))
		_states.Add(DriveStateEnum.EndReadC4, New DriveStates.ParameterStates.EndReadParameter(Me, DriveStateEnum.BeginReadPLCParam1199, True))
		_states.Add(DriveStateEnum.BeginReadPLCParam1199, New DriveStates.ParameterStates.BeginReadPLCParam1199(Me))
		' The final read ends in Idle, which is one of the two states from which ReadParameters
		' will start a new pass.
		_states.Add(DriveStateEnum.EndReadPLCParam1199, New DriveStates.ParameterStates.EndReadParameter(Me, DriveStateEnum.Idle, False))
		_states.Add(DriveStateEnum.BeginWriteCommonParameters, New BeginWriteCommonParameters(Me))
		_states.Add(DriveStateEnum.EndWriteCommonParameters, New EndWriteCommonParameters(Me))
		_states.Add(DriveStateEnum.BeginWriteASeriesParameters, New BeginWriteASeriesParameters(Me))
		_states.Add(DriveStateEnum.EndWriteASeriesParameters, New EndWriteASeriesParameters(Me))

		_states.Add(DriveStateEnum.BeginInitingAutoTune, New BeginInitingAutoTune(Me))
		_states.Add(DriveStateEnum.EndInitingAutoTune, New EndInitingAutoTune(Me))
		_states.Add(DriveStateEnum.WaitForAutoTune, New WaitForAutoTune(Me))
		_states.Add(DriveStateEnum.BeginFinishAutoTune, New BeginFinishAutoTune(Me))
		_states.Add(DriveStateEnum.EndFinishAutoTune, New EndFinishAutoTune(Me))

		_states.Add(DriveStateEnum.BeginLogStats, New BeginLogStats(Me))
		_states.Add(DriveStateEnum.EndLogStats, New EndLogStats(Me))
	End Sub

	''' <summary>
	''' Each value keys an entry in States, mostly as Begin/End pairs around one request to the
	''' drive.
	''' </summary>
	Public Enum DriveStateEnum
		Undetectable
		BeginDetectDrive
		EndDetectDrive
		BeginDetectPoles
		EndDetectPoles
		BeginDetectModel
		EndDetectModel
		BeginDetectCapacity
		EndDetectCapacity
		BeginDetectFaults
		EndDetectFaults
		Idle
		BeginReset
		WaitForDriveReset
		EndReset
		BeginReadBaseFrequency
		EndReadBaseFrequency
		BeginReadCurrent
		EndReadCurrent
		BeginReadCapacity
		EndReadCapacity
		BeginReadPoles
		EndReadPoles
		BeginReadVoltage
		EndReadVoltage
		BeginReadMotorFrequency
		EndReadMotorFrequency
		BeginReadGainFrequency
		EndReadGainFrequency
		BeginReadEncoderPPR
		EndReadEncoderPPR
		BeginReadOverspeedDetection
		EndReadOverspeedDetection
		BeginReadPLC
		EndReadPLC

		BeginReadControlMethod
		EndReadControlMethod
		BeginReadSpeedGainMax
		EndREadSpeedGainMax
		BeginReadC4
		EndReadC4
		BeginReadPLCParam1199
		EndReadPLCParam1199
		BeginWriteCommonParameters
		EndWriteCommonParameters
		BeginWriteASeriesParameters
		EndWriteASeriesParameters
		BeginInitingAutoTune
		EndInitingAutoTune
		WaitForAutoTune
		BeginFinishAutoTune
		EndFinishAutoTune

		BeginLogStats
		EndLogStats
		BeginParamClear
		WaitForParamClear
		EndParamClear
		BeginWriteParamSet
		EndWriteParamSet
	End Enum

	''' <summary>
	''' DriveDetected and IsASeries branch on this value; only Sensing and Undetectable count as no
	''' drive found.
	''' </summary>
	Public Enum DriveFamilyEnum
		'Sensing indicates that we're in the process of scanning the network, looking for new drives on the network.
		Sensing
		Undetectable
		A800
		A700
		D700
		E800
		' Families the views and motor states compare against. Detection never sets them; it
		' reports Sensing, Undetectable or one of the Mitsubishi families above.
		Unknown
		PowerFlex753
		PowerFlex755
		CPM
		Apprentice
	End Enum

	Public Property DriveFamily() As DriveFamilyEnum
		Get
			Return _driveFamily
		End Get

		Set(ByVal value As DriveFamilyEnum)
			'test to see if object actually has been updated, and fire events if it has.
			If _driveFamily <> value Then
				' Besides DriveFamily, notifications go out for the three derived properties whose
				' getters read it, so bindings to them refresh.
				_driveFamily = value
				NotifyPropertyChanged("DriveFamily")
				NotifyPropertyChanged("DriveDetected")
				NotifyPropertyChanged("IsASeries")
				NotifyPropertyChanged("IsDriveIdleAndE800")
			End If
		End Set
	End Property

	Public Property DriveModelNumber() As String
		Get
			Return _driveModelNumber
		End Get
		Set(ByVal value As String)
			' VB string comparison treats Nothing and "" as equal, so switching between those two
			' raises no notification.
			If _driveModelNumber <> value Then
				_driveModelNumber = value
				NotifyPropertyChanged("DriveModelNumber")
			End If
		End Set
	End Property

	Public Property FaultMessage() As String
		Get
			Return _faultMessage
		End Get
		Set(ByVal value As String)
			If _faultMessage <> value Then
				_faultMessage = value
				NotifyPropertyChanged("FaultMessage")
			End If
		End Set
	End Property

	Public ReadOnly Property DriveDetected() As Boolean
		Get
			' Every family other than these two, including Unknown, counts as detected.
			If Me.DriveFamily = DriveFamilyEnum.Undetectable Then
				Return False
			ElseIf Me.DriveFamily = DriveFamilyEnum.Sensing Then
				Return False
			Else
				Return True
			End If
		End Get
	End Property

	Public ReadOnly Property IsASeries() As Boolean
		Get
			' Everything except D700, Undetectable and Sensing returns True, so E800 and the
			' families from Unknown onward are also treated as A-series.
			If Me.DriveFamily = DriveFamilyEnum.D700 Then
				Return False
			ElseIf Me.DriveFamily = DriveFamilyEnum.Undetectable Then
				Return False
			ElseIf Me.DriveFamily = DriveFamilyEnum.Sensing Then
				Return False
			Else
				Return True
			End If
		End Get
	End Property

	Public Property IsAutoTuning() As Boolean
		Get
			Return _isAutoTuning
		End Get
		Set(ByVal value As Boolean)
			If _isAutoTuning <> value Then
				_isAutoTuning = value
				NotifyPropertyChanged("IsAutoTuning")
			End If
		End Set

	End Property

	Public Property AutotuneStatus() As String
		Get
			Return _autotuneStatus
		End Get
		Set(ByVal value As String)
			If _autotuneStatus <> value Then
				_autotuneStatus = value
				NotifyPropertyChanged("AutotuneStatus")
			End If
		End Set
	End Property

	Public Property LiveCurrent() As Double
		Get
			Return _liveCurrent
		End Get

		Set(ByVal value As Double)
			' When the stored and new values are considered equal within 0.001, the field keeps
			' its old value and no notification fires, so bindings do not refresh on tiny changes.
			If Not Doubles.AreEqual(_liveCurrent, value, 0.001) Then
				_liveCurrent = value
				NotifyPropertyChanged("LiveCurrent")
			End If
		End Set
	End Property

	Public Property LiveFrequency() As Double
		Get
			Return _liveFrequency
		End Get

		Set(ByVal value As Double)
			If Not Doubles.AreEqual(_liveFrequency, value, 0.001) Then
				_liveFrequency = value
				NotifyPropertyChanged("LiveFrequency")
			End If
		End Set
	End Property

	Public Property LiveVoltage() As Double
		Get
			Return _liveVoltage
		End Get

		Set(ByVal value As Double)
			If Not Doubles.AreEqual(_liveVoltage, value, 0.001) Then
				_liveVoltage = value
				NotifyPropertyChanged("LiveVoltage")
			End If
		End Set
	End Property

	Public ReadOnly Property IsDriveIdle() As Boolean
		Get
			' Reference comparison with the Idle instance held in States.
			Return (State Is States(DriveStateEnum.Idle))
		End Get
	End Property

	Public ReadOnly Property IsDriveIdleAndE800() As Boolean
		Get
			' Both conditions are needed: an idle drive of another family, or an E800 that is not
			' idle, gives False.
			If Not (Me.State Is (Me.States(DriveStateEnum.Idle))) Then
				Return False
			End If
			If Me.DriveFamily = DriveFamilyEnum.E800 Then
				Return True
			Else
				Return False
			End If
		End Get
	End Property

	Public ReadOnly Property ParamSet() As ObservableCollection(Of DriveParameter)
		Get
			Return _paramSet
		End Get
	End Property

	''' <summary>
	''' These public operations forward to the current state object, so what each one does depends
	''' on which state is active.
	''' </summary>
	Public Sub DetectDrive()
		State.DetectDrive()
	End Sub

	Public Sub DetectFaults()
		State.DetectFaults()
	End Sub

	Public Sub Reset()
		State.Reset()
	End Sub

	Public Sub ReadParameters()

		' Proceeds only when State is Idle or EndWriteASeriesParameters. For Idle the inner terms
		' are False And True, giving False, which Not turns into True. For any other state both
		' terms are True, the And is True, and Not makes it False, so the call is silently
		' ignored.
		If Not ((Not State Is States(Drive.DriveStateEnum.Idle)) And (Not State Is States(Drive.DriveStateEnum.EndWriteASeriesParameters))) Then
			' Every raw value is zeroed first, so values from a previous read do not carry over
			' into this pass.
			BaseFrequency.RawDriveValue = 0
			Current.RawDriveValue = 0
			Capacity.RawDriveValue = 0
			Poles.RawDriveValue = 0
			Voltage.RawDriveValue = 0
			MotorFrequency.RawDriveValue = 0
			GainFrequency.RawDriveValue = 0
			EncoderResolution.RawDriveValue = 0
			OverspeedDetection.RawDriveValue = 0
			PLC.RawDriveValue = 0
			ControlMethod.RawDriveValue = 0
			C4.RawDriveValue = 0
			BrakeReleaseCurrent.RawDriveValue = 0
			State.ReadParameter()
		End If
	End Sub

	Public Sub WriteParameters()
		State.WriteParameters()
	End Sub

	Public Function AnyParamsZero() As Boolean
		' These five settings are checked for every family. A D700 returns False after them, while
		' other families also need nonzero poles, encoder resolution and overspeed detection. For
		' example, a D700 with Poles at 0 and the five set returns False, but an A800 with the
		' same values returns True. Current, GainFrequency, PLC, ControlMethod and
		' BrakeReleaseCurrent are not checked.
		If Doubles.AreEqual(0.0, BaseFrequency.UserValue, 0.001) Then
			Return True
		ElseIf Doubles.AreEqual(0.0, Capacity.UserValue, 0.001) Then
			Return True
		ElseIf Doubles.AreEqual(0.0, Voltage.UserValue, 0.001) Then
			Return True
		ElseIf Doubles.AreEqual(0.0, MotorFrequency.UserValue, 0.001) Then
			Return True
		ElseIf Doubles.AreEqual(0.0, C4.UserValue, 0.001) Then
			Return True
		End If
		If Me.DriveFamily = DriveFamilyEnum.D700 Then
			Return False
		End If
		If Doubles.AreEqual(0.0, Poles.UserValue, 0.001) Then
			Return True
		ElseIf Doubles.AreEqual(0.0, EncoderResolution.UserValue, 0.001) Then
			Return True
		ElseIf Doubles.AreEqual(0.0, OverspeedDetection.UserValue, 0.001) Then
			Return True
		Else
			Return False
		End If
	End Function

	Public Sub AutoTune()
		' The flag is set before the write begins, so it is already true while the current state's
		' WriteParameters runs; nothing in this method clears it.
		IsAutoTuning = True
		State.WriteParameters()
	End Sub

	Public Sub ResetDriveInfo()
		'called after we remove the faulted drive.  Without doing this, after we 
		'restart the program, we think that we have a drive, and we don't do a 
		'reset, and we crash.
		FaultMessage = ""
		' Setting DriveFamily to Undetectable also notifies DriveDetected, IsASeries and
		' IsDriveIdleAndE800, which now all read False.
		DriveModelNumber = ""
		DriveFamily = DriveFamilyEnum.Undetectable
	End Sub

	Public Sub Undetectable()
		State.Undetectable()
	End Sub

	Public Function GetCueForFault() As Double
		' Reads the global Show instance; Double.MinValue stands for no cue selected, so callers
		' that record it with a fault have to recognise that value.
		If Not Show.Instance.CueSelectionManager.CurrentCue Is Nothing Then
			Return Show.Instance.CueSelectionManager.CurrentCue.CueNumber
		Else
			Return Double.MinValue
		End If
	End Function

	Public Sub ParametersSaved()
		' The child IsDirtyChanged handlers only ever raise the drive flag, so clearing each child
		' below does not mark the drive dirty again.
		IsDirty = False

		BaseFrequency.IsDirty = False
		Current.IsDirty = False
		Capacity.IsDirty = False
		Poles.IsDirty = False
		Voltage.IsDirty = False
		MotorFrequency.IsDirty = False
		GainFrequency.IsDirty = False
		EncoderResolution.IsDirty = False
		OverspeedDetection.IsDirty = False
		PLC.IsDirty = False
		ControlMethod.IsDirty = False
		C4.IsDirty = False
		BrakeReleaseCurrent.IsDirty = False
	End Sub


	''' <summary>
	''' Each call starts a fresh empty list, discarding earlier stats, then swaps the watched
	''' movement so the previous one stops triggering logging.
	''' </summary>
	Public Sub LogStats(ByVal move As MotorMovement)
		LoggedStats = New List(Of DriveStats)
		LoggingMovement = move
	End Sub

	Public Sub IssueNetworkRequest(ByVal msg As String)
		' Invokes the delegate passed to the constructor synchronously, on the caller's thread.
		_messageDelegate.Invoke(msg)
	End Sub

	Public Sub LoadParameterSet(ByVal filePath As String)

		'this function loads the file at the filepath
		'into the observablecollection for binding to views.

		If File.Exists(filePath) Then
			' A missing file leaves the current set untouched, and a malformed one throws
			' FileFormatException before Clear runs, so the set is replaced only once the XML has
			' parsed.
			Dim loadDoc As XDocument
			Try
				loadDoc = XDocument.Load(filePath)
			Catch ex As XmlException
				Throw New FileFormatException
			End Try
			_paramSet.Clear()

			' Descendants matches parameter elements at any depth; each one is read from its
			' number, scaling and value child elements.
			Dim DriveParameters = loadDoc.Descendants("parameter")

			For Each parameterElement As XElement In DriveParameters
				' Initialised inside the loop, so each element starts from zero rather than from
				' the previous element's values.
				Dim paramValue As Integer = Nothing
				Dim paramScalingFactor As Double = Nothing

				XMLHelper.ParseInteger(paramValue, parameterElement.<number>.Value)
				XMLHelper.ParseDouble(paramScalingFactor, parameterElement.<scaling>.Value)

				' This constructor takes the scaling first and the number second, the reverse of
				' the order they are parsed above.
				Dim drivePar = New DriveParameter(paramScalingFactor, paramValue)

				XMLHelper.ParseDouble(drivePar.UserValue, parameterElement.<value>.Value)

				_paramSet.Add(drivePar)

			Next

		End If
	End Sub

	Public Sub WriteParamSetToDrive()
		' An empty set, for example before any file has been loaded, is never sent.
		If _paramSet.Count < 1 Then
			Return
		End If

		' Begins with a parameter clear on the current state; the states for clearing and then
		' writing the set, BeginParamClear through EndWriteParamSet, are registered in
		' InitializeDriveStates.
		State.ClearParams()
	End Sub

	''' <summary>
	''' The sender is ignored; stats are requested only when the watched movement reports that it is
	''' running, so all other state changes do nothing.
	''' </summary>
	Private Sub HandleLoggingMoveStateChanged(ByVal sender As IGoable)
		If Not LoggingMovement Is Nothing Then
			If LoggingMovement.State.IsRunning Then
				State.LogStats()
			End If
		End If
	End Sub

	Private Sub InitDriveErrors()
		' Keys are raw fault codes; indexing with a code that is not listed throws
		' KeyNotFoundException.
		DriveErrors = New Dictionary(Of Integer, String)
		DriveErrors.Add(&H0, "No fault")
		DriveErrors.Add(&H10, "E.OC1 - Overcurrent trip during acceleration")
		DriveErrors.Add(&H11, "E.OC2  - Overcurrent trip during constant speed")
		DriveErrors.Add(&H12, "E.OC3 - Overcurrent trip during deceleration or stop")
		DriveErrors.Add(&H20, "E.OV1 - Regenerative overvoltage trip during acceleration")
		DriveErrors.Add(&H21, "E.OV2 - Regenerative overvoltage trip during constant speed")
		DriveErrors.Add(&H22, "E.OV3 - Regenerative overvoltage trip during deceleration or stop")
		DriveErrors.Add(&H30, "E.THT - Inverter overload trip (electronic thermal relay function)")
		DriveErrors.Add(&H31, "E.THM - Motor overload trip (electronic thermal relay function)")
		DriveErrors.Add(&H40, "E.FIN - Fin overheat")
		DriveErrors.Add(&H50, "E.IPF - Instantaneous power failure")
		DriveErrors.Add(&H51, "E.UVT - Undervoltage")
		DriveErrors.Add(&H52, "E.ILF - Input phase loss")
		DriveErrors.Add(&H60, "E.OLT - Stall prevention")
		DriveErrors.Add(&H61, "E.SOT - Loss of synchronism detection")
		DriveErrors.Add(&H70, "E.BE - Brake transistor alarm detection")
		DriveErrors.Add(&H80, "E.GF - Output side earth (ground) fault overcurrent at start")
		DriveErrors.Add(&H81, "E.LF - Output phase loss")
		DriveErrors.Add(&H90, "E.OHT - External thermal relay operation")
		DriveErrors.Add(&H91, "E.PTC - PTC thermistor operation")
		DriveErrors.Add(&HA0, "E.OPT - Option fault")
		DriveErrors.Add(&HA1, "E.OP1 - Communication option fault")
		DriveErrors.Add(&HA4, "E.16 - E16 Brake Fault")
		DriveErrors.Add(&HA5, "E.17 - User defined PLC error 17")
		DriveErrors.Add(&HA6, "E.18 - User defined PLC error 18")
		DriveErrors.Add(&HA7, "E.19 - User defined PLC error 19")
		DriveErrors.Add(&HA8, "E.20 - User defined PLC error 20")
		DriveErrors.Add(&HB0, "E.PE - Parameter storage device fault")
		DriveErrors.Add(&HB1, "E.PUE - PU disconnection")
		DriveErrors.Add(&HB2, "E.RET - Retry count excess")
		DriveErrors.Add(&HB3, "E.PE2 - Parameter storage device fault")
		DriveErrors.Add(&HC0, "E.CPU - CPU fault: CPU")
		DriveErrors.Add(&HC1, "E.CTE - Short circuit see pg637")
		DriveErrors.Add(&HC2, "E.P24 - 24 VDC power fault")
		DriveErrors.Add(&HC4, "E.CDO - Output current detection value exceeded")
		DriveErrors.Add(&HC5, "E.IOH - Inrush current limit circuit fault")
		DriveErrors.Add(&HC6, "E.SER - Communication fault (inverter)")
		DriveErrors.Add(&HC7, "E.AIE - Analog input fault")
		DriveErrors.Add(&HC8, "E.USB - USB communication fault")
		DriveErrors.Add(&HC9, "E.SAF - Safety circuit fault")
		DriveErrors.Add(&HCA, "E.PBT - Internal circuit fault E.p67")
		DriveErrors.Add(&HD0, "E.OS - Overspeed occurrence")
		DriveErrors.Add(&HD1, "E.OSD - Speed deviation excess detection")
		DriveErrors.Add(&HD2, "E.ECT - Signal loss detection")
		DriveErrors.Add(&HD3, "E.OD - Excessive position fault")
		DriveErrors.Add(&HD5, "E.MB1 - Brake sequence fault MB1")
		DriveErrors.Add(&HD6, "E.MB2 - Brake sequence fault MB2")
		DriveErrors.Add(&HD7, "E.MB3 - Brake sequence fault MB3")
		DriveErrors.Add(&HD8, "E.MB4 - Brake sequence fault MB4")
		DriveErrors.Add(&HD9, "E.MB5 - Brake sequence fault MB5")
		DriveErrors.Add(&HDA, "E.MB6 - Brake sequence fault MB6")
		DriveErrors.Add(&HDB, "E.MB7 - Brake sequence fault MB7")
		DriveErrors.Add(&HDC, "E.EP - Encoder phase fault")
		DriveErrors.Add(&HE1, "E.IAH - Abnormal internal temperature")
		DriveErrors.Add(&HE4, "E.LCI - 4 mA input fault")
		DriveErrors.Add(&HE5, "E.PCH - Pre-charge fault")
		DriveErrors.Add(&HE6, "E.PID - PID signal fault")
		DriveErrors.Add(&HF1, "E.1 - Option fault 1")
		DriveErrors.Add(&HF2, "E.2 - Option fault 2")
		DriveErrors.Add(&HF3, "E.3 - Option fault 3")
		DriveErrors.Add(&HF5, "E.5 - CPU fault 5")
		DriveErrors.Add(&HF6, "E.6 - CPU fault 6")
		DriveErrors.Add(&HF7, "E.7 - CPU fault 7")
		DriveErrors.Add(&HFB, "E.11 - Opposite rotation deceleration fault")
		DriveErrors.Add(&HFD, "E.13 - Internal circuit fault E. 13")
	End Sub

	Public Async Sub LeavingEStop()
		' Only a drive still in Sensing is re-detected. As an Async Sub it returns to the caller
		' at the Await, so callers cannot wait for the detection; after one second DetectDrive
		' runs without checking the family again.
		If DriveFamily = DriveFamilyEnum.Sensing Then
			Await Task.Delay(1000)
			Me.DetectDrive()
		End If
	End Sub
End Class
