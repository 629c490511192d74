Imports System.Windows

Namespace Controls.RoleManagement
''' <summary>
''' Keeps the window returned for this control at construction time.
''' </summary>
Public Class CreateRoleControl


    Private _parentWindow As Window

    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        _parentWindow = Window.GetWindow(Me)
    End Sub


End Class
End Namespace
