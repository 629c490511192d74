' Presents a temporary Modbus write-coil movement to WPF bindings, copying the coil number and
' output state from the movement's ModbusWriteCoilSpike at construction. Output is the single
' source for the CoilActivated and CoilClear Boolean views. Their setters go through Output, which
' raises notifications for all three, and Coil accepts only values of 1 or more.
#Region "Option Statements"

Option Explicit On
Option Strict On

#End Region

#Region "Imports Statements"

Imports System.ComponentModel
Imports Zenletix.SpikemarkCore
Imports Zenletix.SpikemarkCore.Spikes
Imports Zenletix.SpikemarkCore.Stagehand
Imports Zenletix.SpikemarkWPF.ViewModels.Stagehands

#End Region

Namespace ViewModels.Movements

    Public Class TemporaryModbusMovementVM : Inherits MovementVM

#Region "Member Variables"

        Private ReadOnly _modbusMove As ModbusWriteCoilMovement
        Private ReadOnly _backingStagehandVm As ModbusEffectVM
        Private _coil As Integer
        Private _output As SwitchState
        Private _ActionLabel As String
        Private _DirectionLabel As String
        Private _DirectionColor As String

#End Region

#Region "Constructor"

        Public Sub New(ByVal modbusMove As ModbusWriteCoilMovement, ByVal authProvider As IAuthorizationProvider)

            MyBase.New(modbusMove, authProvider)

            _modbusMove = modbusMove
            ' The effect is wrapped once in a ModbusEffectVM, which BackingStagehandVm returns
            ' unchanged afterwards.
            _backingStagehandVm = New ModbusEffectVM(modbusMove.ModbusEffect, Nothing)

            ' Position must be a ModbusWriteCoilSpike, or either cast throws InvalidCastException.
            ' Values are copied, and the shown setters change only these fields.
            _coil = CType(modbusMove.Position, ModbusWriteCoilSpike).Coil
            _output = CType(modbusMove.Position, ModbusWriteCoilSpike).Output

        End Sub

#End Region

#Region "Properties"

        Public Overrides ReadOnly Property BackingStagehandVm() As StagehandVM
            Get
                Return _backingStagehandVm
            End Get
        End Property

        Public ReadOnly Property ParentId() As Double
            Get
                Return Me.BackingMovement.Parent.ID
            End Get
        End Property

        Public Property Coil() As Integer
            Get
                Return _coil
            End Get
            Set(value As Integer)
                ' Equality is checked before the range, so reassigning the current value returns
                ' without validation or notification. Example: with _coil at 3, setting 3 does
                ' nothing, setting 0 throws ArgumentOutOfRangeException, and setting 4 stores the
                ' value and notifies.
                If _coil = value Then Return
                If value < 1 Then Throw New ArgumentOutOfRangeException()
                _coil = value
                NotifyPropertyChanged("Coil")
            End Set
        End Property

        ''' <summary>
        ''' Setting False selects Clear, so clearing Activated always lands on Clear rather than
        ''' keeping another state.
        ''' </summary>
        Public Property CoilActivated() As Boolean
            Get
                Return If(Me.Output = SwitchState.Activated, True, False)
            End Get
            Set(ByVal value As Boolean)
                If value Then
                    Me.Output = SwitchState.Activated
                Else
                    Me.Output = SwitchState.Clear
                End If
            End Set
        End Property
        Public Property CoilClear() As Boolean
            Get
                Return If(Me.Output = SwitchState.Clear, True, False)
            End Get
            Set(ByVal value As Boolean)
                If value Then
                    Me.Output = SwitchState.Clear
                Else
                    Me.Output = SwitchState.Activated
                End If
            End Set
        End Property

        Public Property Output() As SwitchState
            Get
                Return _output
            End Get
            Set(ByVal value As SwitchState)
                ' There is no equality check, so every assignment raises all three notifications,
                ' keeping both Boolean views in step with Output.
                _output = value

                NotifyPropertyChanged("Output")
                NotifyPropertyChanged("CoilActivated")
                NotifyPropertyChanged("CoilClear")
            End Set
        End Property

        Public Overrides ReadOnly Property ActionLabel As String
            Get
                Return _ActionLabel
            End Get
        End Property

        Public Overrides ReadOnly Property DirectionLabel As String
            Get
                Return _DirectionLabel
            End Get
        End Property

        Public Overrides ReadOnly Property DirectionColor As String
            Get
                Return _DirectionColor
            End Get
        End Property

#End Region

    End Class

End Namespace
