' Holds a single Boolean setting, initially False, read through GetMotorMoveDisplayUnits and
' written through SetMotorMoveDisplayUnits, which ignores writes of the current value.
Namespace Models
    Public Class MotorMovementEditParameters
        Private _motorMoveDisplayUnits As Boolean = False

        Public Function GetMotorMoveDisplayUnits() As Boolean
            Return _motorMoveDisplayUnits
        End Function

        Public Sub SetMotorMoveDisplayUnits(newValue As Boolean)
            If newValue = _motorMoveDisplayUnits Then Return
            _motorMoveDisplayUnits = newValue
        End Sub
    End Class
End Namespace
