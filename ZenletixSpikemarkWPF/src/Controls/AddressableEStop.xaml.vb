' Code-behind for a tree view control that lets the user expand or collapse a whole tree from a
' button and reorder a right-clicked node among its siblings. The expand and collapse buttons find
' their TreeView as the second child of the first DockPanel among the button and its ancestors,
' then walk the generated item containers. The right mouse down and up handlers record the
' right-clicked TreeViewItems. The move up and move down handlers read the first recorded item's
' DataContext as a TreeNode and move it past the nearest active sibling.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports ZENLETIX.DataStructures
Imports ZENLETIX.DataStructures.Tree
Imports Zenletix.SpikemarkWPF.ViewModels
Imports Microsoft.Xaml.Behaviors

Namespace Controls
'''
''' Addressable EStop control
'''
Partial Public Class AddressableEStop
		' Maintains order of selection
	Private ReadOnly _rightSelectedTVIs As List(Of TreeViewItem)

		' Balances first/last events
	Private _downCounts As Integer = 0
	''' <summary>
	''' Together with _downCounts, this counts right-button presses and releases. When the two are
	''' equal at a press, every earlier press has been released, so that press starts a new
	''' selection.
	''' </summary>
	Private _upCounts As Integer = 0

		Public Sub New()
			Me.InitializeComponent()
			_rightSelectedTVIs = New List(Of TreeViewItem)()
		End Sub

		#Region "Existing Event Handlers"
		Private Sub ExpandAll_Click(ByVal sender As Object, ByVal e As Windows.RoutedEventArgs)
			Dim treeV = Me.FindTreeView(sender)
			If treeV IsNot Nothing Then
				Me.ToggleTreeView(treeV, True)
			End If
		End Sub

		Private Sub CollapseAll_Click(ByVal sender As Object, ByVal e As Windows.RoutedEventArgs)
			Dim treeV = Me.FindTreeView(sender)
			If treeV IsNot Nothing Then
				Me.ToggleTreeView(treeV, False)
			End If
		End Sub

		Private Function FindTreeView(ByVal sender As Object) As TreeView
			Dim btn As Button = TryCast(sender, Button)
			If btn Is Nothing Then
				Return Nothing
			End If
			Dim dp As DockPanel = Nothing
			' The button and its ancestors are searched in turn, and the loop stops at the first
			' DockPanel returned.
			For Each doParent As DependencyObject In btn.GetSelfAndAncestors()
				Dim parentPanel As DockPanel = TryCast(doParent, DockPanel)
				If parentPanel IsNot Nothing Then
					dp = parentPanel
					Exit For
				End If
			Next doParent
			' The tree view is expected at index 1 of that panel's children; any other element
			' type there gives Nothing through TryCast.
			Return TryCast(dp.Children(1), TreeView)
		End Function

		Private Sub ToggleTreeView(ByVal tv As TreeView, ByVal expand As Boolean)
			For i As Integer = 0 To tv.Items.Count - 1
				' ContainerFromIndex returns Nothing for items whose container has not been
				' generated, and those items are skipped.
				Dim treeItem As TreeViewItem = TryCast(tv.ItemContainerGenerator.ContainerFromIndex(i), TreeViewItem)
				If treeItem IsNot Nothing Then
					If expand Then
						treeItem.ExpandSubtree()
					Else
						Me.CollapseAllTreeViewItems(treeItem)
					End If
				End If
			Next i
		End Sub

		Private Sub CollapseAllTreeViewItems(ByVal rootTreeViewItem As TreeViewItem)
			Dim stack = New Stack(Of TreeViewItem)()
			stack.Push(rootTreeViewItem)
			' Depth-first walk with an explicit stack. Nothing entries pushed for ungenerated
			' child containers are popped and dropped at the null check.
			Do While 0 <> stack.Count

				Dim child As TreeViewItem = stack.Pop()
				If child IsNot Nothing Then
					child.IsExpanded = False
					For i As Integer = 0 To child.Items.Count - 1
						stack.Push(TryCast(child.ItemContainerGenerator.ContainerFromIndex(i), TreeViewItem))
					Next i
				End If
			Loop
		End Sub
		#End Region

		Private Sub TVItemMoveUp_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
			Dim tNode As TreeNode(Of IShowstopperNodeVM) = Me.GetRightSelectedNode()
			' Only a node with at least one sibling before it is moved up; at index 0 nothing
			' happens.
			If tNode IsNot Nothing AndAlso tNode.Parent.Children.IndexOf(tNode) >= 1 Then
				' Example: with siblings A (active), B (inactive) and C, where C is selected, the
				' search from index 2 skips B and returns 0, so C moves to position 0. If no
				' earlier sibling is active, the node's own index comes back and MoveTo gets its
				' current position.
				Dim newPosition As Integer = Me.FindPreviousVisibleNodePosition(tNode.Parent, tNode)
				tNode.Parent.MoveTo(newPosition, tNode)
			End If
		End Sub

		Private Sub TVItemMoveDown_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
			Dim tNode As TreeNode(Of IShowstopperNodeVM) = Me.GetRightSelectedNode()
			If tNode IsNot Nothing AndAlso tNode.Parent.Children.IndexOf(tNode) <= tNode.Parent.Children.Count Then
				Dim newPosition As Integer = Me.FindNextVisibleNodePosition(tNode.Parent, tNode)
				tNode.Parent.MoveTo(newPosition, tNode)
			End If
		End Sub

		''' <summary>
		''' Uses the first TreeViewItem recorded in the current right-click gesture. It returns
		''' Nothing when none was recorded, when its DataContext is not a TreeNode of
		''' IShowstopperNodeVM, or when the node has no parent, so callers need a single null check.
		''' </summary>
		Private Function GetRightSelectedNode() As TreeNode(Of IShowstopperNodeVM)
			If _rightSelectedTVIs.Count < 1 Then
				Return Nothing
			End If
			Dim tNode As TreeNode(Of IShowstopperNodeVM) = TryCast(_rightSelectedTVIs(0).DataContext, TreeNode(Of IShowstopperNodeVM))
			If Nothing Is tNode Then
				Return Nothing
			End If
			If Nothing Is tNode.Parent Then
				Return Nothing
			End If
			Return tNode
		End Function

		''' <summary>
		''' Scans the siblings after the current node and returns the first index whose Data.Active
		''' is true, jumping over inactive ones. It falls back to the current index when no later
		''' sibling is active.
		''' </summary>
		Private Function FindNextVisibleNodePosition(ByVal parentNode As TreeNode(Of IShowstopperNodeVM), ByVal currentNode As TreeNode(Of IShowstopperNodeVM)) As Integer
			Dim startPosition As Integer = parentNode.Children.IndexOf(currentNode)
			For i As Integer = startPosition + 1 To parentNode.ChildCount - 1
				If parentNode.Children(i).Data.Active Then
					Return i
				End If
			Next i
			Return startPosition
		End Function

		''' <summary>
		''' Mirrors the forward search, scanning from the sibling just before the current node down
		''' to index 0.
		''' </summary>
		Private Function FindPreviousVisibleNodePosition(ByVal parentNode As TreeNode(Of IShowstopperNodeVM), ByVal currentNode As TreeNode(Of IShowstopperNodeVM)) As Integer
			Dim startPosition As Integer = parentNode.Children.IndexOf(currentNode)
			For i As Integer = startPosition - 1 To 0 Step -1
				If parentNode.Children(i).Data.Active Then
					Return i
				End If
			Next i
			Return startPosition
		End Function

		Private Sub TreeViewItem_MouseRightButtonDown(ByVal sender As Object, ByVal e As MouseButtonEventArgs)
			Dim tvi As TreeViewItem = TryCast(sender, TreeViewItem)
			If tvi Is Nothing Then
				Return
			End If
			' Equal counts mean all previous presses were matched by releases, so this press
			' starts a new gesture and the counters and list are reset before adding. Example:
			' after one press and one release (1, 1), the next press clears the list and records
			' only the new item.
			If _downCounts = _upCounts Then
				_downCounts = 0
				_upCounts = 0
				Me._rightSelectedTVIs.Clear()
			End If
			Me._rightSelectedTVIs.Add(tvi)
			_downCounts += 1
		End Sub

		Private Sub TreeViewItem_MouseRightButtonUp(ByVal sender As Object, ByVal e As MouseButtonEventArgs)
			' Only counted here; the recorded list is cleared at the next press once releases have
			' caught up with presses.
			_upCounts += 1
		End Sub
	End Class
End Namespace
