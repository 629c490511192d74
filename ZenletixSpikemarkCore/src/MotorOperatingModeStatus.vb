''' <summary>
''' Decodes an integer operating-mode word into five Boolean enable flags, reading the bits straight
''' from _value on each access. Writing a different number to Value records the prior word and
''' raises a change notification for all five flag names.
''' </summary>
Public Class MotorOperatingModeStatus
  Inherits BaseComponent


  Public Sub New()
    ' pass
  End Sub


  ' bit fields
  Private Enum OperatingModeMask
    ''' <summary>
    ''' Bit 3 (value 8) has no member, so every flag ignores it. For example, Value = 19 (16 + 2 +
    ''' 1) gives AxisEnabled, MotorOutputEnabled and PositionLoopEnabled.
    ''' </summary>
    AxisEnabled = 1
    MotorOutputEnabled = 2
    CurrentControlEnabled = 4
    PositionLoopEnabled = 16
    TrajectoryEnabled = 32
  End Enum


  Private _oldValue As Integer = 0
  Private _value As Integer = 0


  Public Property Value As Integer
    Get
      Return _value
    End Get
    Set(value As Integer)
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
    ' Once any differing write has happened this stays True, because _oldValue is only replaced
    ' together with _value.
    Return (_oldValue <> _value)
  End Get
  End Property

  Public ReadOnly Property AxisEnabled As Boolean
  Get
    Return ((_value And OperatingModeMask.AxisEnabled) <> 0)
  End Get
  End Property
  Public ReadOnly Property MotorOutputEnabled As Boolean
  Get
    Return ((_value And OperatingModeMask.MotorOutputEnabled) <> 0)
  End Get
  End Property
  Public ReadOnly Property CurrentControlEnabled As Boolean
  Get
    Return ((_value And OperatingModeMask.CurrentControlEnabled) <> 0)
  End Get
  End Property
  Public ReadOnly Property PositionLoopEnabled As Boolean
  Get
    Return ((_value And OperatingModeMask.PositionLoopEnabled) <> 0)
  End Get
  End Property
  Public ReadOnly Property TrajectoryLoopEnabled As Boolean
  Get
    Return ((_value And OperatingModeMask.TrajectoryEnabled) <> 0)
  End Get
  End Property

  ' Notify all properties changed
  Private Sub NotifyAllPropertiesChanged()
    ' The last name matches the property TrajectoryLoopEnabled, not the mask member
    ' TrajectoryEnabled.
    NotifyPropertyChanged("AxisEnabled")
    NotifyPropertyChanged("MotorOutputEnabled")
    NotifyPropertyChanged("CurrentControlEnabled")
    NotifyPropertyChanged("PositionLoopEnabled")
    NotifyPropertyChanged("TrajectoryLoopEnabled")
  End Sub

End Class
