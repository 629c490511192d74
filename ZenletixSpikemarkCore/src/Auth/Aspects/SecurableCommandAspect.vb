' Declares SecurableCommandAspect with no members, base type or attributes, so it adds no
' behaviour.
Namespace Auth.Aspects
Public Class SecurableCommandAspect

End Class
End Namespace
