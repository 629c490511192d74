' This code-behind adds no logic of its own beyond the markup.
Namespace Controls.RoleManagement
Public Class RoleList

End Class
End Namespace
