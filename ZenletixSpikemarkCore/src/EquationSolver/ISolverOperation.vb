Namespace EquationSolver
    ''' <summary>
    ''' Each side is itself an ISolverOperation, so an expression forms a tree that ReturnValue can
    ''' evaluate.
    ''' </summary>
    Public Interface ISolverOperation

        ''' <summary>
        ''' The value on the left hand side of the <see cref="OperatorTypeEnum"/>.
        ''' </summary>
        Property LeftValue As ISolverOperation

        ''' <summary>
        ''' The value on the right hand side of the operator.
        ''' </summary>
        Property RightValue As ISolverOperation

        ''' <summary>
        ''' The post calculated return value of this operation.
        ''' </summary>
        ''' <returns><see cref="System.Double"/></returns>
        Function ReturnValue() As Double

    End Interface
End Namespace
