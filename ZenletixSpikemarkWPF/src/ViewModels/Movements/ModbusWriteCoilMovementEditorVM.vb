' Edits a Modbus coil-write movement by copying the coil number and output state out of the
' movement's position into local fields when constructed, letting the bound editor control change
' those fields, and writing them back only on SaveChanges. SaveChanges builds a fresh
' ModbusWriteCoilSpike and assigns it as the backing movement's Position, while CancelChanges
' reads the stored position back through the public setters so that bindings refresh.
' CoilActivated and CoilClear are two boolean views over Output that stay in step because Output
' raises change notifications for all three.
Imports System.ComponentModel
Imports Zenletix.SpikemarkCore
Imports Zenletix.SpikemarkCore.Movements
Imports Zenletix.SpikemarkCore.Spikes

Namespace ViewModels.Movements
Public Class ModbusWriteCoilMovementEditorVM : Inherits MovementEditorVM

   Private ReadOnly _backingMove As ModbusWriteCoilMovement
   Private _WindowTitle As String = "Modbus Write Coil Movement Editor"
   Public Overrides ReadOnly Property WindowTitle As String
      Get
         Return _WindowTitle
      End Get
   End Property

   Public Sub New(modbusWriteCoilMovementVM As ModbusWriteCoilMovementVM)
      MyBase.New(modbusWriteCoilMovementVM)
      _backingMove = modbusWriteCoilMovementVM.BackingModbusWriteCoilMovement
      ' These assign the fields directly, so a stored coil below 1 is not checked and no
      ' notification is raised during construction.
      _coil = modbusWriteCoilMovementVM.Position.Coil
      _output = modbusWriteCoilMovementVM.Position.Output
   End Sub

   Private _coil As Integer
   Public Property Coil As Integer
      Get
         Return _coil
      End Get
      Set(value As Integer)
         If _coil <> value Then
            ' Only a changed value reaches this check, so coil numbers start at 1 and 0 or a
            ' negative number throws.
            If value < 1 Then Throw New ArgumentOutOfRangeException
            _coil = value
            NotifyPropertyChanged("Coil")
         End If
      End Set
   End Property

   Public Property CoilActivated As Boolean
      Get
         Return Output = Stagehand.SwitchState.Activated
      End Get
      Set(value As Boolean)
         If value Then
            Output = Stagehand.SwitchState.Activated
         Else
            Output = Stagehand.SwitchState.Clear
         End If
      End Set
   End Property
   Public Property CoilClear As Boolean
      Get
         Return Output = Stagehand.SwitchState.Clear
      End Get
      Set(value As Boolean)
         ' Clearing CoilClear means activating the coil, mirroring CoilActivated, so either
         ' radio-style binding can drive Output.
         If value Then
            Output = Stagehand.SwitchState.Clear
         Else
            Output = Stagehand.SwitchState.Activated
         End If
      End Set
   End Property

   Private _output as Stagehand.SwitchState
   Public Property Output As Stagehand.SwitchState
      Get
         Return _output
      End Get
      Set(value As Stagehand.SwitchState)
         ' Notifies on every assignment, even an unchanged one, and also raises CoilActivated and
         ' CoilClear because both are derived from this value.
         _output = value
         NotifyPropertyChanged("Output")
         NotifyPropertyChanged("CoilActivated")
         NotifyPropertyChanged("CoilClear")
      End Set
   End Property

   

   Public Overrides Function GetEditorControl() As System.Windows.Controls.ContentControl
      Dim retVal = New WriteCoilMovementEditorControl
      retVal.DataContext = Me
      Return retVal
   End Function

   Public Overrides Sub SaveChanges()
      Dim coilSpike = New ModbusWriteCoilSpike
      coilSpike.Coil = Coil
      coilSpike.Output = Output
      ' The position is replaced rather than modified, so CancelChanges always restores the last
      ' saved coil and output.
      _backingMove.Position = coilSpike
   End Sub

   Public Overrides Sub CancelChanges()
      ' The cast throws InvalidCastException if the stored position is not a ModbusWriteCoilSpike.
      Dim coilSpike = CType(_backingMove.Position, ModbusWriteCoilSpike)
      Coil = coilSpike.Coil
      Output = coilSpike.Output
   End Sub

End Class
End Namespace
