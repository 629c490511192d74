Imports Zenletix.SpikemarkWPF.ViewModels.Auth.Roles

Namespace Controls.RoleManagement
Public Class RoleEditingControl

    Public Property CurrentRole As EditableRoleVM
    ''' <summary>
    ''' Setting DataContext to Nothing locally stops the parent's DataContext from being inherited.
    ''' </summary>
    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        Me.DataContext = Nothing
    End Sub

    ''' <summary>
    ''' Bindings in this control resolve against the given role.
    ''' </summary>
    Public Sub New(ByVal currentRole As EditableRoleVM)
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        me.CurrentRole = currentRole
        Me.DataContext = CurrentRole
    End Sub
End Class
End Namespace
