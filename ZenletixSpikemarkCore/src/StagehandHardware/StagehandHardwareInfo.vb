Imports System.IO
Imports Zenletix.SpikemarkCore.MotorStates.MotionTraits

Namespace StagehandHardware
    ''' <summary>
    ''' What one version of stagehand hardware can do and how it is talked to: the opcodes polled
    ''' and sent on first connection, the motion trait that builds motion commands, the feature
    ''' flags and the firmware that belongs to it. Each hardware version derives its own class.
    ''' </summary>
    Public MustInherit Class StagehandHardwareInfo
        Inherits BaseComponent

        ''' <summary>
        ''' Simulated hardware versions, as stored in a motor's SimulatingHardwareVersion. Version
        ''' 5 boards ramp with one acceleration for both directions; from version 6 acceleration
        ''' and deceleration are set apart.
        ''' </summary>
        Public Const SYMMETRIC_ACCEL_DECEL_HARDWARE_VERSION As String = "5"
        Public Const ASYMMETRIC_ACCEL_DECEL_HARDWARE_VERSION As String = "6"

        ''' <summary>
        ''' Firmware files lie below this folder, one subfolder per hardware version.
        ''' </summary>
        Protected Shared ReadOnly BASE_DIRECTORY As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Firmware")

        Protected _stagehand As Stagehand
        Protected _minorHardwareVersion As Integer = -1
        Protected _supportsAsymmetricAcceleration As Boolean = False
        Protected _supportsAbsoluteEncoders As Boolean = False
        Protected _supportsDriveFluxing As Boolean = False
        Protected _supportsCAT1Deceleration As Boolean = False

        Private _firmwareVersion As Integer = -1
        Private _outdated As Boolean = False

        ''' <summary>
        ''' A motor gets the LM629 motion trait unless its version sets another one; other
        ''' stagehands have none.
        ''' </summary>
        Public Sub New(stagehand As Stagehand)
            _stagehand = stagehand
            Dim mtr As Motor = TryCast(stagehand, Motor)
            If mtr IsNot Nothing Then
                _defaultMotionTrait = New LM629MotionTrait(mtr)
            End If
        End Sub

        Public MustOverride ReadOnly Property MajorHardwareVersion As Integer

        Public MustOverride ReadOnly Property FirmwareDirectory As String

        ''' <summary>
        ''' The request that asks the hardware for its full status.
        ''' </summary>
        Public MustOverride ReadOnly Property StatusOpcode As String

        Public MustOverride ReadOnly Property Description As String

        ''' <summary>
        ''' -1 until the hardware has reported it.
        ''' </summary>
        Public Overridable Property MinorHardwareVersion As Integer
            Get
                Return _minorHardwareVersion
            End Get
            Set(ByVal value As Integer)
                If value <> _minorHardwareVersion Then
                    _minorHardwareVersion = value
                    NotifyPropertyChanged("MinorHardwareVersion")
                End If
            End Set
        End Property

        ''' <summary>
        ''' The firmware version the hardware reported, -1 until it has. A reported version older
        ''' than CurrentFirmwareVersion marks the hardware Outdated.
        ''' </summary>
        Public Property FirmwareVersion As Integer
            Get
                Return _firmwareVersion
            End Get
            Set(ByVal value As Integer)
                If value <> _firmwareVersion Then
                    _firmwareVersion = value
                    NotifyPropertyChanged("FirmwareVersion")
                    If value <> -1 AndAlso value < CurrentFirmwareVersion Then
                        Outdated = True
                    End If
                End If
            End Set
        End Property

        ''' <summary>
        ''' True when the firmware on the hardware is older than the one shipped for it.
        ''' </summary>
        Public Overridable Property Outdated As Boolean
            Get
                Return _outdated
            End Get
            Set(ByVal value As Boolean)
                If value <> _outdated Then
                    _outdated = value
                    NotifyPropertyChanged("Outdated")
                End If
            End Set
        End Property

        ''' <summary>
        ''' The newest firmware file in FirmwareDirectory: the file whose name is the largest
        ''' version number (for example 112.bin). Nothing when the folder holds none.
        ''' </summary>
        Public ReadOnly Property CurrentFirmwarePath As String
            Get
                Dim best As String = Nothing
                Dim bestVersion As Integer = -1
                If String.IsNullOrEmpty(FirmwareDirectory) OrElse Not Directory.Exists(FirmwareDirectory) Then
                    Return Nothing
                End If
                For Each file As String In Directory.GetFiles(FirmwareDirectory)
                    Dim version As Integer
                    If Integer.TryParse(Path.GetFileNameWithoutExtension(file), version) AndAlso version > bestVersion Then
                        bestVersion = version
                        best = file
                    End If
                Next
                Return best
            End Get
        End Property

        ''' <summary>
        ''' The version of the firmware file at CurrentFirmwarePath, -1 when there is none.
        ''' </summary>
        Public Overridable ReadOnly Property CurrentFirmwareVersion As Integer
            Get
                Dim file As String = CurrentFirmwarePath
                Dim version As Integer
                If file IsNot Nothing AndAlso Integer.TryParse(Path.GetFileNameWithoutExtension(file), version) Then
                    Return version
                End If
                Return -1
            End Get
        End Property

        ''' <summary>
        ''' Requests sent on every polling cycle.
        ''' </summary>
        Public Overridable ReadOnly Property PollingOpcodes As String()
            Get
                Return New String() {}
            End Get
        End Property

        ''' <summary>
        ''' Requests sent once when the connection comes up.
        ''' </summary>
        Public Overridable ReadOnly Property FirstConnectedOpcodes As String()
            Get
                Return New String() {}
            End Get
        End Property

        Private ReadOnly _defaultMotionTrait As IPlatformMotionTrait
        Public Overridable ReadOnly Property PlatformMotionTrait As IPlatformMotionTrait
            Get
                Return _defaultMotionTrait
            End Get
        End Property

        Public Overridable ReadOnly Property CanReset As Boolean
            Get
                Return False
            End Get
        End Property

        Public ReadOnly Property SupportsAsymmetricAcceleration As Boolean
            Get
                Return _supportsAsymmetricAcceleration
            End Get
        End Property

        Public ReadOnly Property SupportsCAT1Deceleration As Boolean
            Get
                Return _supportsCAT1Deceleration
            End Get
        End Property

        Public Overridable Sub SetAsymmetricSupport(isSupported As Boolean)
        End Sub

        ''' <summary>
        ''' Only hardware that supports drive fluxing does anything here.
        ''' </summary>
        Public Overridable Sub FluxDrive(flux As Boolean)
        End Sub

        ''' <summary>
        ''' Only hardware that supports CAT1 deceleration does anything here.
        ''' </summary>
        Public Overridable Sub RequestCAT1Stop()
        End Sub

    End Class
End Namespace
