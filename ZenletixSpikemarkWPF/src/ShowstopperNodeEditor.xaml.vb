Imports System.Windows.Controls

Imports Zenletix.SpikemarkWPF.UserControls
Imports ZENLETIX.DataStructures
Imports ZENLETIX.Logging
Imports Zenletix.SpikemarkWPF.ViewModels

Partial Public Class ShowstopperNodeEditor

    Private Sub LeaveGroupBtn_Click(ByVal sender As Object, ByVal e As Windows.RoutedEventArgs)
        Dim btn As Button = TryCast(sender, Button)
        If btn IsNot Nothing Then
            ' The node comes from the button's Tag, and the click is ignored when the sender or
            ' Tag doesn't match; the ShowstopperVM in nodeEditorLsv's DataContext receives the
            ' LeaveGroup call.
            Dim node As Tree.TreeNode(Of IShowstopperNodeVM) = TryCast(btn.Tag, Tree.TreeNode(Of IShowstopperNodeVM))
            If node IsNot Nothing Then
                CType(nodeEditorLsv.DataContext, ShowstopperVM).LeaveGroup(node)
            End If
        End If
    End Sub

    Public Sub New()
        InitializeComponent()
    End Sub

End Class
