' Sums two child operations, so nested nodes form an expression tree evaluated recursively through
' ReturnValue.
Namespace EquationSolver
Public Class AdditionOperation
    Implements ISolverOperation

    Public Property LeftValue As ISolverOperation Implements ISolverOperation.LeftValue

    Public Property RightValue As ISolverOperation Implements ISolverOperation.RightValue


    Public Function ReturnValue() As Double Implements ISolverOperation.ReturnValue
        ' Left is evaluated before right, and both must be set.
        Return LeftValue.ReturnValue + RightValue.ReturnValue
    End Function


End Class
End Namespace
