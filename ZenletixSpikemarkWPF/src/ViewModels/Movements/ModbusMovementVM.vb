' Presents a Modbus write-coil movement inside a cue, turning its coil target into a label and a
' colour. DirectionLabel and DirectionColor both come from the Output of the movement's Position,
' and a Position change reported by the movement refreshes Position and both derived properties
' together.
Imports System.ComponentModel
Imports Zenletix.SpikemarkCore.Stagehand
Imports Zenletix.SpikemarkWPF.ViewModels.Stagehands
Imports Zenletix.SpikemarkCore

Namespace ViewModels.Movements
    Public Class ModbusMovementVM
        Inherits MovementVM
        ''' <summary>
        ''' Label and colour pairs for the two coil outcomes; the colours are returned as hex
        ''' strings through DirectionColor.
        ''' </summary>
        Const MODBUS_ON_WORD As String = "ACTIVATES"
        Const MODBUS_OFF_WORD As String = "CLEARS"
        Const MODBUS_ON_COLOR As String = "#FFA0D68A"
        Const MODBUS_OFF_COLOR As String = "#FFE6594F"
        Private ReadOnly _backingModbusMovement As ModbusWriteCoilMovement
        Private ReadOnly _backingStagehandVm As ModbusEffectVM
        ''' <summary>
        ''' Never reassigned in this class, so ActionLabel returns "trigger" for every Modbus
        ''' movement.
        ''' </summary>
        Private _ActionLabel As String = "trigger"

        Public Sub New(modbusMove As ModbusWriteCoilMovement, modbusVm As ModbusEffectVM, authProvider As IAuthorizationProvider)
            MyBase.New(modbusMove, authProvider)
            _backingStagehandVm = modbusVm
            _backingModbusMovement = modbusMove
            AddHandler _backingModbusMovement.PropertyChanged, AddressOf HandleBackingModbusMovePropertyChanged
        End Sub
        Public ReadOnly Property BackingModbusMovement As ModbusWriteCoilMovement
            Get
                Return _backingModbusMovement
            End Get
        End Property

        Public Overrides ReadOnly Property BackingStagehandVm As StagehandVM
            Get
                Return _backingStagehandVm
            End Get
        End Property

        Public ReadOnly Property Position As ModbusWriteCoilSpike
            Get
                Return BackingModbusMovement.Position
            End Get
        End Property


        ''' <summary>
        ''' Any Output other than SwitchedOn is shown with the off word.
        ''' </summary>
        Public Overrides ReadOnly Property DirectionLabel As String
            Get

                If Position.Output = SwitchState.SwitchedOn Then
                    Return MODBUS_ON_WORD
                Else
                    Return MODBUS_OFF_WORD
                End If
            End Get
        End Property
        ''' <summary>
        ''' Uses the same test as DirectionLabel, so the label and its colour always match.
        ''' </summary>
        Public Overrides ReadOnly Property DirectionColor As String
            Get

                If Position.Output = SwitchState.SwitchedOn Then
                    Return MODBUS_ON_COLOR
                Else
                    Return MODBUS_OFF_COLOR
                End If
            End Get
        End Property

        Public Overrides ReadOnly Property ActionLabel As String
            Get
                Return _ActionLabel
            End Get

        End Property


        ''' <summary>
        ''' Only a change the movement reports as "Position" refreshes these properties, because the
        ''' handler is attached to the movement and not to the spike object it holds.
        ''' </summary>
        Private Sub HandleBackingModbusMovePropertyChanged(sender As Object, e As PropertyChangedEventArgs)
            If e.PropertyName = "Position" Then
                NotifyPropertyChanged("Position")
                NotifyPropertyChanged("DirectionLabel")
                NotifyPropertyChanged("DirectionColor")
            End If
        End Sub
    End Class
End Namespace
