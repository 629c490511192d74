' Edits the coil number and output state of an older Modbus write-coil movement. The constructor
' copies both values from the movement's ModbusWriteCoilSpike position into fields, and the
' properties edit only those fields. CoilActivated and CoilClear are Boolean views of Output for
' the editor's controls. A ModbusEffectVM around the movement's effect is exposed to the base as
' its stagehand view model.
Imports Zenletix.SpikemarkCore
Imports Zenletix.SpikemarkCore.Persistence.V2.Models
Imports System.ComponentModel
Imports Zenletix.SpikemarkCore.Stagehand
Imports Zenletix.SpikemarkWPF.ViewModels.Stagehands

Namespace ViewModels.Movements
    Public Class ModbusMovementEditorVM
        Inherits OldMovementVM

#Region "Private members"
        ''' <summary>
        ''' The movement passed in; its Position must be a ModbusWriteCoilSpike or the constructor
        ''' throws InvalidCastException.
        ''' </summary>
        Private ReadOnly _oldModbusMove As OldModbusWriteCoilMovement
        Private ReadOnly _backingStagehandVm As ModbusEffectVM
        ''' <summary>
        ''' The coil number and state being edited, first copied from the spike at construction.
        ''' </summary>
        Private _coil As Integer
        Private _output As SwitchState


#End Region

#Region "Constructor"

        Public Sub New(oldModbusMove As OldModbusWriteCoilMovement, authProvider As IAuthorizationProvider)
            MyBase.New(oldModbusMove, authProvider)
            _oldModbusMove = oldModbusMove
            _backingStagehandVm = New ModbusEffectVM(oldModbusMove.ModbusEffect, Nothing)
            ' The position is cast twice, once for each value; both casts need the same spike
            ' type.
            _coil = DirectCast(oldModbusMove.Position, ModbusWriteCoilSpike).Coil
            _output = DirectCast(oldModbusMove.Position, ModbusWriteCoilSpike).Output
        End Sub
#End Region

#Region "Properties"

        Public Overrides ReadOnly Property BackingStagehandVm As StagehandVM
            Get
                Return _backingStagehandVm
            End Get
        End Property

        ''' <summary>
        ''' Passes through the ID of the parent of the base's BackingOldMovement.
        ''' </summary>
        Public ReadOnly Property ParentId As Double
            Get
                Return BackingOldMovement.Parent.ID
            End Get
        End Property

        Public Property Coil() As Integer
            Get
                Return _coil
            End Get
            Set(value As Integer)
                Dim oldValue = _coil
                ' The equality test runs before the range check, so assigning the current value
                ' returns quietly even if it is below 1. For example, with _coil = 0 from the
                ' spike, setting 0 does nothing, but with _coil = 5, setting 0 throws
                ' ArgumentOutOfRangeException, and setting 1 is accepted.
                If oldValue = value Then Exit Property
                If value < 1 Then Throw New ArgumentOutOfRangeException
                _coil = value
                NotifyPropertyChanged("Coil")
            End Set
        End Property

        Public Property CoilActivated() As Boolean
            Get
                ' With Output = Unknown, both CoilActivated and CoilClear read False. Assigning
                ' either of them True or False always leaves Output Activated or Clear.
                Return If(Me.Output = SwitchState.Activated, True, False)
            End Get
            Set(value As Boolean)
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
            Set(value As Boolean)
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
            Set(value As SwitchState)
                ' There is no equality check, so every assignment raises all three notifications.
                _output = value
                NotifyPropertyChanged("Output")
                ' Setting Output automatically triggers a change in the following, so we have to notify PropertyChanged for these as well
                NotifyPropertyChanged("CoilActivated")
                NotifyPropertyChanged("CoilClear")
            End Set
        End Property

#End Region

#Region "Swim lane presentation"
        ''' <summary>
        ''' The three swim-lane overrides return private fields of this class, and no code in this
        ''' class assigns them.
        ''' </summary>
        Public Overrides ReadOnly Property ActionLabel As String
            Get
                Return _ActionLabel
            End Get
        End Property
        Private _ActionLabel As String

        Public Overrides ReadOnly Property DirectionLabel As String
            Get
                Return _DirectionLabel
            End Get
        End Property
        Private _DirectionLabel As String

        Public Overrides ReadOnly Property DirectionColor As String
            Get
                Return _DirectionColor
            End Get
        End Property
        Private _DirectionColor As String
#End Region

    End Class
End Namespace
