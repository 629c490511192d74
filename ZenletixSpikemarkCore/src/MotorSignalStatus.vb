''' <summary>
''' Decodes an integer signal word into thirteen Boolean flags for encoder, Hall, limit, capture and
''' axis lines. Value stores the word. Only when a different number is written does it keep the
''' earlier one in _oldValue and raise a notification for every flag name. Each flag masks the
''' current Value when read, so the flags always reflect the latest write.
''' </summary>
Public Class MotorSignalStatus
  Inherits BaseComponent

  Public Sub New()
    ' pass
  End Sub


  ' bit fields
  Private Enum SignalRegisterMask
    ''' <summary>
    ''' Bits 11 and 12 (2048 and 4096) have no member, so those bits never reach any flag. For
    ''' example, Value = 8256 (8192 + 64) makes AxisIn and NotEnableIn True.
    ''' </summary>
    EncoderA = 1
    EncoderB = 2
    EncoderIndex = 4
    CaptureInput = 8
    PositiveLimit = 16
    NegativeLimit = 32
    AxisIn = 64
    HallA = 128
    HallB = 256
    HallC = 512
    AxisOut = 1024
    NotEnableIn = 8192
    FaultOut = 16384
  End Enum

  Private _oldValue As Integer = 0
  Private _value As Integer = 0

  Public Property Value As Integer
    Get
      Return _value
    End Get
    Set(value As Integer)
      ' Equal writes skip both the _oldValue update and the notifications, so repeated polling of
      ' an unchanged word raises no events.
      If _value <> value Then
        _oldValue = _value
        _value = value
        If Changed Then
          NotifyAllPropertiesChanged()
        End If
      End If
    End Set
  End Property


  ' if value changed
  Public ReadOnly Property Changed As Boolean
  Get
    ' Once any differing write has happened this remains True, since _oldValue is only replaced
    ' together with _value.
    Return (_oldValue <> _value)
  End Get
  End Property


  ' set status signals
  Public ReadOnly Property EncoderA As Boolean
    Get
      Return (Value And SignalRegisterMask.EncoderA) <> 0
    End Get
  End Property
  Public ReadOnly Property EncoderB As Boolean
    Get
      Return (Value And SignalRegisterMask.EncoderB) <> 0
    End Get
  End Property
  Public ReadOnly Property EncoderIndex As Boolean
    Get
      Return (Value And SignalRegisterMask.EncoderIndex) <> 0
    End Get
  End Property
  Public ReadOnly Property CaptureInput As Boolean
    Get
      Return (Value And SignalRegisterMask.CaptureInput) <> 0
    End Get
  End Property
  Public ReadOnly Property PositiveLimit As Boolean
    Get
      Return (Value And SignalRegisterMask.PositiveLimit) <> 0
    End Get
  End Property
  Public ReadOnly Property NegativeLimit As Boolean
    Get
      Return (Value And SignalRegisterMask.NegativeLimit) <> 0
    End Get
  End Property
  Public ReadOnly Property AxisIn As Boolean
    Get
      Return (Value And SignalRegisterMask.AxisIn) <> 0
    End Get
  End Property
  Public ReadOnly Property HallA As Boolean
    Get
      Return (Value And SignalRegisterMask.HallA) <> 0
    End Get
  End Property
  Public ReadOnly Property HallB As Boolean
    Get
      Return (Value And SignalRegisterMask.HallB) <> 0
    End Get
  End Property
  Public ReadOnly Property HallC As Boolean
    Get
      Return (Value And SignalRegisterMask.HallC) <> 0
    End Get
  End Property
  Public ReadOnly Property AxisOut As Boolean
    Get
      Return (Value And SignalRegisterMask.AxisOut) <> 0
    End Get
  End Property
  Public ReadOnly Property NotEnableIn As Boolean
    Get
      Return (Value And SignalRegisterMask.NotEnableIn) <> 0
    End Get
  End Property
  Public ReadOnly Property FaultOut As Boolean
    Get
      Return (Value And SignalRegisterMask.FaultOut) <> 0
    End Get
  End Property

  ' Notify all properties changed
  Private Sub NotifyAllPropertiesChanged()
    ' All thirteen names are raised on every change, regardless of which bits flipped. Each string
    ' has to match its property name exactly.
    NotifyPropertyChanged("EncoderA")
    NotifyPropertyChanged("EncoderB")
    NotifyPropertyChanged("EncoderIndex")
    NotifyPropertyChanged("CaptureInput")
    NotifyPropertyChanged("PositiveLimit")
    NotifyPropertyChanged("NegativeLimit")
    NotifyPropertyChanged("AxisIn")
    NotifyPropertyChanged("HallA")
    NotifyPropertyChanged("HallB")
    NotifyPropertyChanged("HallC")
    NotifyPropertyChanged("AxisOut")
    NotifyPropertyChanged("NotEnableIn")
    NotifyPropertyChanged("FaultOut")
  End Sub
End Class
