' Stands in for LogAttribute of PostSharp.Patterns.Diagnostics (PostSharp's logging pattern library).
' No logging weaver runs here, so the attribute only marks its target and adds no logging.
Imports PostSharp.Extensibility

Namespace PostSharp.Patterns.Diagnostics
    ''' <summary>
    ''' Marks a class for method logging; AttributeExclude:=True (inherited from MulticastAttribute)
    ''' takes the target out of logging.
    ''' </summary>
    Public Class LogAttribute
        Inherits MulticastAttribute

    End Class
End Namespace
