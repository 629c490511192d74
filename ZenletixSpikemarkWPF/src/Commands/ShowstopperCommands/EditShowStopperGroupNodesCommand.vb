' Opens a modal editor for showstopper group nodes, bound to the shared showstopper model from
' ModelManager. The command is always enabled, and access depends only on the permission named in
' its attribute.
Imports System.Windows
Imports Zenletix.SpikemarkCore.Auth.Aspects

Namespace Commands.ShowstopperCommands
    Public Class EditShowStopperGroupNodesCommand
        Inherits SecuredCommand

        Protected Overrides Function SecureCanExecute(ByVal parameter As Object) As Boolean
            Return True
        End Function

        Private _Name As String = "Edit SS4 Group Nodes"

        Protected Overrides ReadOnly Property Name As String
            Get
                Return _Name
            End Get
        End Property

        <AuthorizationAspect(PermissionName:="Edit SS4 Group Nodes")>
        Protected Overrides Sub SecureExecute(ByVal parameter As Object)
            Dim wnd As New ShowstopperGroupNodeEditor
            wnd.Owner = Application.Current.MainWindow
            ' Only the list view gets the model as its DataContext, not the whole window.
            wnd.groupNodeLsv.DataContext = ViewModels.ModelManager.Instance.ShowstopperModel
            ' Blocks until the editor is closed.
            wnd.ShowDialog()
        End Sub
    End Class
End Namespace
