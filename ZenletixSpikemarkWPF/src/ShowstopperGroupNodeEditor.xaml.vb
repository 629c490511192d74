Imports System.Windows.Controls

Imports Zenletix.SpikemarkWPF.UserControls
Imports ZENLETIX.DataStructures
Imports ZENLETIX.Logging
Imports Zenletix.SpikemarkWPF.ViewModels

Public Class ShowstopperGroupNodeEditor

    Private Sub LeaveGroupBtn_Click(ByVal sender As Object, ByVal e As Windows.RoutedEventArgs)
        ' The button's Tag carries the tree node to act on; a sender that isn't a Button, or a Tag
        ' that isn't a TreeNode of IShowstopperNodeVM, makes the click do nothing.
        Dim btn As Button = TryCast(sender, Button)
        If btn IsNot Nothing Then
            Dim node As Tree.TreeNode(Of IShowstopperNodeVM) = TryCast(btn.Tag, Tree.TreeNode(Of IShowstopperNodeVM))
            If node IsNot Nothing Then
                ' The list view's DataContext must be a ShowstopperVM, and CType throws otherwise;
                ' the view model changes the tree, not this control.
                CType(groupNodeLsv.DataContext, ShowstopperVM).LeaveGroup(node)
            End If
        End If
    End Sub

    Private Sub AddGroupBtn_Click(ByVal sender As Object, ByVal e As Windows.RoutedEventArgs)
        ' Every click adds a group with the same default name, and this handler does not check for
        ' duplicates.
        CType(groupNodeLsv.DataContext, ShowstopperVM).AddNewGroupNode("New Group")
    End Sub

    Private Sub DeleteGroupBtn_Click(ByVal sender As Object, ByVal e As Windows.RoutedEventArgs)
        Dim btn As Button = TryCast(sender, Button)
        If btn IsNot Nothing Then
            ' Uses the same Tag guard as LeaveGroupBtn_Click before handing the node to
            ' DeleteGroup.
            Dim node As Tree.TreeNode(Of IShowstopperNodeVM) = TryCast(btn.Tag, Tree.TreeNode(Of IShowstopperNodeVM))
            If node IsNot Nothing Then
                CType(groupNodeLsv.DataContext, ShowstopperVM).DeleteGroup(node)
            End If
        End If
    End Sub

#Region " Constructor "

    Public Sub New()
        InitializeComponent()
    End Sub

#End Region


End Class
