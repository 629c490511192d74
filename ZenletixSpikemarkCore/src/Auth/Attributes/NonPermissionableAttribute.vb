' Marker attribute with no data for properties, methods and classes;
' RestrictedDisableAuthDuringAspect.CompileTimeValidate skips applying its aspect to any method
' carrying it.
Namespace Auth.Attributes
<System.AttributeUsage(AttributeTargets.Property Or AttributeTargets.Method Or AttributeTargets.Class, AllowMultiple:=False, Inherited:=True)>
Public Class NonPermissionableAttribute
    Inherits Attribute

    Public Sub New()

    End Sub

End Class
End Namespace
