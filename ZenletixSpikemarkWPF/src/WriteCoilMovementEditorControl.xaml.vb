''' <summary>
''' Editor of a Modbus write-coil movement: the coil number and the state it is written to. The
''' view model is the DataContext.
''' </summary>
Public Class WriteCoilMovementEditorControl
End Class
