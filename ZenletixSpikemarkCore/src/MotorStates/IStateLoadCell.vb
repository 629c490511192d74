' Notification hooks for load cell state changes and load cell mismatches.
Namespace MotorStates
    Public Interface IStateLoadCell

        Sub LoadCellStateChanged()
        Sub LoadCellMismatch()

    End Interface
End Namespace
