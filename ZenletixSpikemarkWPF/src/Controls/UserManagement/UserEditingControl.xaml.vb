Imports System.Windows
Imports System.Windows.Controls
Imports Zenletix.SpikemarkWPF.ViewModels.Auth

Namespace Controls.UserManagement
    ''' <summary>
    ''' Interaction logic for UserEditingControl.xaml
    ''' </summary>
    Partial Public Class UserEditingControl
        Inherits UserControl
        ''' <summary>
        ''' Gets or sets the CurrentUser
        ''' </summary>
        Public Property CurrentUser() As EditableUserVM

        ''' <summary>
        ''' Initializes a new instance of the <see cref="UserEditingControl" /> class.
        ''' </summary>
        Public Sub New()
            Me.InitializeComponent()
            ' A local Nothing overrides any inherited DataContext, so bindings stay empty until a
            ' user is supplied.
            Me.DataContext = Nothing
        End Sub
        ''' <summary>
        ''' Binds the control to the supplied user, which may be Nothing.
        ''' </summary>
        Public Sub New(currentUser As EditableUserVM)
            Me.InitializeComponent()
            Me.CurrentUser = currentUser
            Me.DataContext = Me.CurrentUser
        End Sub
    End Class
End Namespace
