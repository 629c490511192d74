''' <summary>
''' Cue step that drives one output coil to a fixed state. The Coil setter rejects values below 1,
''' but the constructors do not check.
''' </summary>
Public Class ModbusWriteCoilSpike
    Inherits Zenletix.SpikemarkCore.Spikes.Spike

    '' Initializer. Nothing important , just doing this because PostSharp was complaning about private constructors
    Public Sub New()
        ' Defaults give coil 1, Activated and an empty name, so a new instance already passes the
        ' Coil setter's range rule.
        MyClass.New("", 1, Stagehand.SwitchState.Activated)
    End Sub

    '' Constructor for this Spike
    ''<param name="coil">Coil Number that this spike will run when invoked</param>
    ''<param name="output">Value of the coil when this spike is invoked</param>
    Public Sub New(ByVal coil As Int32, ByVal output As Stagehand.SwitchState)
        MyClass.New(String.Empty, coil, output)
    End Sub

    '' Constructor for this Spike
    ''<param name="name">Name of this Spike</param>
    ''<param name="coil">Coil Number that this spike will run when invoked</param>
    ''<param name="output">Value of the coil when this spike is invoked</param>
    Public Sub New(ByVal name As String, ByVal coil As Int32, ByVal output As Stagehand.SwitchState)
        MyBase.New(name, 0)

        ' Fields are set directly, so the range check, change notification and IsDirty are not
        ' applied during construction.
        _coil = coil
        _output = output
    End Sub

    Private _coil As Int32

    Public Property Coil() As Int32
        Get
            Return _coil
        End Get
        Set(ByVal value As Int32)
            ' Unchanged values return early so neither a notification nor IsDirty is raised. A
            ' value below 1 throws before any state changes.
            If value <> _coil Then
                If value < 1 Then
                    Throw New ArgumentOutOfRangeException
                End If

                _coil = value
                Me.NotifyPropertyChanged("Coil")
                Me.IsDirty = True
            End If
        End Set
    End Property

    Private _output As Stagehand.SwitchState


    Public Property Output() As Stagehand.SwitchState
        Get
            Return _output
        End Get
        Set(ByVal value As Stagehand.SwitchState)
            If value <> _output Then
                _output = value
                Me.NotifyPropertyChanged("Output")
                Me.IsDirty = True
            End If
        End Set
    End Property

    '' Duplicate this particular ModbusWriteCoilSpike
    ''<returns>A new instance of ModbusWriteCoilSpike with the same settings</returns>
    Public Function Duplicate() As ModbusWriteCoilSpike
        ' Only coil and output carry over. The copy gets an empty name.
        Return New ModbusWriteCoilSpike(_coil, _output)
    End Function

End Class
