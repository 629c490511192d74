''' <summary>
''' Class provides convenience tools for using Copley Motor Activity Status (Object 200F).
''' Instantiate one of these objects and assign Spin to the value of register 200F; access properties for status values.
''' </summary>
Public Class MotorActivityStatus : Inherits BaseComponent
    ''' <summary>
    ''' Holds the register value from before the latest effective assignment. Together with _value
    ''' it drives every *Changed property. Both fields start at 0, so Changed is false until a
    ''' nonzero value is assigned.
    ''' </summary>
    Private _oldValue As Integer = 0

    Private _value As Integer = 0

    ''' <summary>
    ''' The value of the status register.
    ''' </summary>
    Public Property Value As Integer
        Get
            Return _value
        End Get

        Set
            ' Assigning an equal value returns early and leaves _oldValue alone. The *Changed
            ' properties therefore keep describing the last real transition instead of resetting
            ' to false.
            If _value = Value Then
                Exit Property
            End If

            ' The old value must be saved before _value is overwritten, because every *Changed
            ' comparison reads both fields.
            _oldValue = _value
            _value = Value
            ' Changed is always true here, since equal values already returned above. The guard
            ' only lets notifications run after a real transition.
            If Changed Then
                NotifyAllPropertiesChanged()
            End If
        End Set
    End Property

    ''' <summary>
    ''' Whether the value of the status register has changed since the last save.
    ''' </summary>
    Public ReadOnly Property Changed As Boolean
        Get
            ' Compares the whole register. A change in bits 5 or 6, which no property decodes,
            ' still makes this true while every per-field *Changed stays false.
            Return _oldValue <> _value
        End Get
    End Property

    Public ReadOnly Property PhasingInitialized As Boolean
        Get
            ' Each flag property is true when any bit under its mask is set in the current value.
            Return (_value And ActivityRegisterMask.PhasingInitialized) <> 0
        End Get
    End Property

    Public ReadOnly Property PhasingInitializedChanged As Boolean
        Get
            ' Each *Changed partner compares only its own masked bits in the old and new values.
            ' For example, going from 1025 to 1024 makes PhasingInitializedChanged true and
            ' InMotionChanged false.
            Return (_value And ActivityRegisterMask.PhasingInitialized) <> (_oldValue And ActivityRegisterMask.PhasingInitialized)
        End Get
    End Property

    Public ReadOnly Property AtMaxVelocity As Boolean
        Get
            Return (_value And ActivityRegisterMask.AtMaxVelocity) <> 0
        End Get
    End Property

    Public ReadOnly Property AtMaxVelocityChanged As Boolean
        Get
            Return (_value And ActivityRegisterMask.AtMaxVelocity) <> (_oldValue And ActivityRegisterMask.AtMaxVelocity)
        End Get
    End Property

    Public ReadOnly Property Tracking As Boolean
        Get
            Return (_value And ActivityRegisterMask.Tracking) <> 0
        End Get
    End Property

    Public ReadOnly Property TrackingChanged As Boolean
        Get
            Return (_value And ActivityRegisterMask.Tracking) <> (_oldValue And ActivityRegisterMask.Tracking)
        End Get
    End Property

    Public ReadOnly Property CurrentProfileMode As ProfileMode
        Get
            ' Keeps bits 3 and 4 and shifts them down to a value from 0 to 3, which is converted
            ' to ProfileMode. For example, a register of 16 gives 16 And 24 = 16, then 16 >> 3 =
            ' 2, which is SCurve.
            Return (_value And ActivityRegisterMask.CurrentProfileMode) >> 3
        End Get
    End Property

    Public ReadOnly Property CurrentProfileModeChanged As Boolean
        Get
            ' Compares the masked bits before the shift, which gives the same answer as comparing
            ' the decoded modes.
            Return (_value And ActivityRegisterMask.CurrentProfileMode) <> (_oldValue And ActivityRegisterMask.CurrentProfileMode)
        End Get
    End Property

    Public ReadOnly Property AxisSettled As Boolean
        Get
            Return (_value And ActivityRegisterMask.Settled) <> 0
        End Get
    End Property

    Public ReadOnly Property AxisSettledChanged As Boolean
        Get
            Return (_value And ActivityRegisterMask.Settled) <> (_oldValue And ActivityRegisterMask.Settled)
        End Get
    End Property

    Public ReadOnly Property PositionLoopEnabled As Boolean
        Get
            Return (_value And ActivityRegisterMask.PositionLoopEnabled) <> 0
        End Get
    End Property

    Public ReadOnly Property PositionLoopEnabledChanged As Boolean
        Get
            Return (_value And ActivityRegisterMask.PositionLoopEnabled) <> (_oldValue And ActivityRegisterMask.PositionLoopEnabled)
        End Get
    End Property

    Public ReadOnly Property PositionCapture As Boolean
        Get
            Return (_value And ActivityRegisterMask.PositionCapture) <> 0
        End Get
    End Property

    Public ReadOnly Property PositionCaptureChanged As Boolean
        Get
            Return (_value And ActivityRegisterMask.PositionCapture) <> (_oldValue And ActivityRegisterMask.PositionCapture)
        End Get
    End Property

    Public ReadOnly Property InMotion As Boolean
        Get
            Return (_value And ActivityRegisterMask.InMotion) <> 0
        End Get
    End Property

    Public ReadOnly Property InMotionChanged As Boolean
        Get
            Return (_value And ActivityRegisterMask.InMotion) <> (_oldValue And ActivityRegisterMask.InMotion)
        End Get
    End Property

    Public ReadOnly Property InPositiveLimit As Boolean
        Get
            Return (_value And ActivityRegisterMask.PosLimit) <> 0
        End Get
    End Property

    Public ReadOnly Property InPositiveLimitChanged As Boolean
        Get
            Return (_value And ActivityRegisterMask.PosLimit) <> (_oldValue And ActivityRegisterMask.PosLimit)
        End Get
    End Property

    Public ReadOnly Property InNegativeLimit As Boolean
        Get
            Return (_value And ActivityRegisterMask.NegLimit) <> 0
        End Get
    End Property

    Public ReadOnly Property InNegativeLimitChanged As Boolean
        Get
            Return (_value And ActivityRegisterMask.NegLimit) <> (_oldValue And ActivityRegisterMask.NegLimit)
        End Get
    End Property

    Public ReadOnly Property ProfileSegment As Integer
        Get
            ' Not shifted, so the result is bits 13 to 15 left in place. It is a multiple of 8192
            ' from 0 to 57344, so a register with only bit 13 set gives 8192, not 1.
            Return _value And ActivityRegisterMask.ProfileSegment
        End Get
    End Property

    Public ReadOnly Property ProfileSegmentChanged As Boolean
        Get
            Return (_value And ActivityRegisterMask.ProfileSegment) <> (_oldValue And ActivityRegisterMask.ProfileSegment)
        End Get
    End Property

    ''' <summary>
    ''' Called from the Value setter once both fields hold their new values. It raises a
    ''' notification only for each decoded field whose masked bits differ, in the order of the
    ''' checks below.
    ''' </summary>
    Private Sub NotifyAllPropertiesChanged()
        If PhasingInitializedChanged Then
            NotifyPropertyChanged(NameOf(PhasingInitialized))
        End If

        If AtMaxVelocityChanged Then
            NotifyPropertyChanged(NameOf(AtMaxVelocity))
        End If

        If TrackingChanged Then
            NotifyPropertyChanged(NameOf(Tracking))
        End If

        If CurrentProfileModeChanged Then
            NotifyPropertyChanged(NameOf(CurrentProfileMode))
        End If

        If AxisSettledChanged Then
            NotifyPropertyChanged(NameOf(AxisSettled))
        End If

        If PositionLoopEnabledChanged Then
            NotifyPropertyChanged(NameOf(PositionLoopEnabled))
        End If

        If PositionCaptureChanged Then
            NotifyPropertyChanged(NameOf(PositionCapture))
        End If

        If InMotionChanged Then
            NotifyPropertyChanged(NameOf(InMotion))
        End If

        If InPositiveLimitChanged Then
            NotifyPropertyChanged(NameOf(InPositiveLimit))
        End If

        If InNegativeLimitChanged Then
            NotifyPropertyChanged(NameOf(InNegativeLimit))
        End If

        ' The notification fires whenever the raw bits 13 to 15 differ, matching the unshifted
        ' value ProfileSegment returns.
        If ProfileSegmentChanged Then
            NotifyPropertyChanged(NameOf(ProfileSegment))
        End If
    End Sub

    ''' <summary>
    ''' Bit masks over the register. 24 covers bits 3 and 4 and 57344 covers bits 13 to 15. Bits
    ''' 5 and 6 are not decoded.
    ''' </summary>
    Private Enum ActivityRegisterMask
        ''' <summary>
        ''' The flags are single-bit masks tested with &lt;&gt; 0. CurrentProfileMode and
        ''' ProfileSegment span several bits and are read back as numbers by their properties.
        ''' </summary>
        PhasingInitialized = 1
        AtMaxVelocity = 2
        Tracking = 4
        CurrentProfileMode = 24
        ''' <summary>
        ''' Bit 7, the value 128. Bits 5 and 6 between the profile-mode field and this flag are
        ''' skipped.
        ''' </summary>
        Settled = 128
        PositionLoopEnabled = 256
        PositionCapture = 512
        InMotion = 1024
        PosLimit = 2048
        NegLimit = 4096
        ProfileSegment = 57344
    End Enum

    ''' <summary>
    ''' The four members cover every combination of bits 3 and 4, so any register value decodes to a
    ''' named mode.
    ''' </summary>
    Public Enum ProfileMode
        Trapezoidal = 0
        VelocityContouring = 1
        SCurve = 2
        ElectronicGear = 3
    End Enum
End Class
