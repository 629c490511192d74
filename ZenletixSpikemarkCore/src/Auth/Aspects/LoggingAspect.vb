' A boundary aspect that writes a console line as each target method is entered, succeeds or
' throws, and exits. PostSharp runs OnSuccess or OnException before OnExit. A normal call
' therefore prints "entered", then "executed successfully", then "exited".
Imports PostSharp.Aspects
Imports PostSharp.Serialization
Namespace Auth.Aspects
<PSerializable>
Public Class LoggingAspect : Inherits OnMethodBoundaryAspect

    Public Sub New()
    End Sub

    Public Overrides Sub OnEntry(ByVal args As MethodExecutionArgs)
        Console.WriteLine(String.Format("The {0} method has been entered", args.Method.Name))
    End Sub

    Public Overrides Sub OnExit(ByVal args As MethodExecutionArgs)
        Console.WriteLine(String.Format("The {0} method has been exited.", args.Method.Name))
    End Sub

    Public Overrides Sub OnSuccess(ByVal args As MethodExecutionArgs)
        Console.WriteLine(String.Format("The {0} method has executed successfully.", args.Method.Name))
    End Sub

    Public Overrides Sub OnException(ByVal args As MethodExecutionArgs)
        Console.WriteLine(String.Format("The {0} method has thrown an exception.", args.Method.Name))
    End Sub

End Class
End Namespace
