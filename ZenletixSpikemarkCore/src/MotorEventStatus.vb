''' <summary>
''' Holds an integer event register read from a motor and exposes each of its fourteen defined bits
''' as a Boolean flag. Writes go through Value, which keeps the previous reading. When the new
''' number differs, Value raises NotifyPropertyChanged, inherited from BaseComponent, for every flag
''' name. Each flag is decoded from the current value every time it is read, so nothing is cached
''' per bit. Value and Changed themselves are never announced.
''' </summary>
Public Class MotorEventStatus
    Inherits BaseComponent

  Public Sub New()
    ' pass
  End Sub


  ' Event register mask
  Private Enum EventRegisterMask
    ''' <summary>
    ''' Each member is a single bit. 8192 (bit 13) has no member, so that bit of Value is never
    ''' reported by any flag.
    ''' </summary>
    MotionComplete = 1
    WrapAround = 2
    Breakpoint1 = 4
    CaptureReceived = 8
    MotionError = 16
    PositiveLimit = 32
    NegativeLimit = 64
    InstructionError = 128
    Disable = 256
    OverTemp = 512
    DriveException = 1024
    CommutationError = 2048
    CurrentFoldback = 4096
    Breakpoint2 = 16384
  End Enum


  Private _oldValue As Integer = 0
  Private _value As Integer = 0

  Public Property Value As Integer
    Get
      Return _value
    End Get
    Set(value As Integer)
      ' Assigning the same number does nothing, so _oldValue keeps the reading from before the
      ' last real change and no notifications fire.
      If _value <> value Then
        _oldValue = _value
        _value = value
        ' Inside this branch _value already differs from _oldValue, so this test always passes
        ' here and every differing write notifies.
        If Changed Then
          NotifyAllPropertiesChanged()
        End If
      End If
    End Set
  End Property


  ' if value changed
  Public ReadOnly Property Changed As Boolean
  Get
    ' This starts False with both fields at 0. _oldValue only moves together with _value on a
    ' differing write, so after the first change this stays True from then on.
    Return (_oldValue <> _value)
  End Get
  End Property


  ' set status
  Public ReadOnly Property MotionComplete As Boolean
    Get
      ' Example: Value = 17 (16 + 1) makes MotionComplete and MotionError True and every other
      ' flag False.
      Return (Value And EventRegisterMask.MotionComplete) <> 0
    End Get
  End Property
  Public ReadOnly Property WrapAround As Boolean
    Get
      Return (Value And EventRegisterMask.WrapAround) <> 0
    End Get
  End Property
  Public ReadOnly Property Breakpoint1 As Boolean
    Get
      Return (Value And EventRegisterMask.Breakpoint1) <> 0
    End Get
  End Property
  Public ReadOnly Property CaptureReceived As Boolean
    Get
      Return (Value And EventRegisterMask.CaptureReceived) <> 0
    End Get
  End Property
  Public ReadOnly Property MotionError As Boolean
    Get
      Return (Value And EventRegisterMask.MotionError) <> 0
    End Get
  End Property
  Public ReadOnly Property PositiveLimit As Boolean
    Get
      Return (Value And EventRegisterMask.PositiveLimit) <> 0
    End Get
  End Property
  Public ReadOnly Property NegativeLimit As Boolean
    Get
      Return (Value And EventRegisterMask.NegativeLimit) <> 0
    End Get
  End Property
  Public ReadOnly Property InstructionError As Boolean
    Get
      Return (Value And EventRegisterMask.InstructionError) <> 0
    End Get
  End Property
  Public ReadOnly Property Disable As Boolean
    Get
      Return (Value And EventRegisterMask.Disable) <> 0
    End Get
  End Property
  Public ReadOnly Property OverTempFault As Boolean
    Get
      Return (Value And EventRegisterMask.OverTemp) <> 0
    End Get
  End Property
  Public ReadOnly Property DriveException As Boolean
    Get
      Return (Value And EventRegisterMask.DriveException) <> 0
    End Get
  End Property
  Public ReadOnly Property CommutationError As Boolean
    Get
      Return (Value And EventRegisterMask.CommutationError) <> 0
    End Get
  End Property
  Public ReadOnly Property CurrentFoldback As Boolean
    Get
      Return (Value And EventRegisterMask.CurrentFoldback) <> 0
    End Get
  End Property
  Public ReadOnly Property Breakpoint2 As Boolean
    Get
      Return (Value And EventRegisterMask.Breakpoint2) <> 0
    End Get
  End Property


  ' Notify all properties changed
  Private Sub NotifyAllPropertiesChanged()
    ' Every flag name is raised on any change, not just those whose bit flipped. The strings must
    ' match the property names, for example OverTempFault rather than the mask name OverTemp.
    NotifyPropertyChanged("MotionComplete")
    NotifyPropertyChanged("WrapAround")
    NotifyPropertyChanged("Breakpoint1")
    NotifyPropertyChanged("CaptureReceived")
    NotifyPropertyChanged("MotionError")
    NotifyPropertyChanged("PositiveLimit")
    NotifyPropertyChanged("NegativeLimit")
    NotifyPropertyChanged("InstructionError")
    NotifyPropertyChanged("Disable")
    NotifyPropertyChanged("OverTempFault")
    NotifyPropertyChanged("DriveException")
    NotifyPropertyChanged("CommutationError")
    NotifyPropertyChanged("CurrentFoldback")
    NotifyPropertyChanged("Breakpoint2")
  End Sub

End Class
