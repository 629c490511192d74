' Keeps the showstopper items and their user-made groups as one tree under a root group named
' "Head". BuildATree makes a fresh root holding one item node per id, Load then regroups and
' reorders those items from saved XML, and Save writes the layout back as flat treeNode records.
' Group tree nodes are tracked in NodeGroups and item tree nodes in AllNodes, and handlers on them
' recompute group status from children and mark the show dirty. Structural changes set
' Show.Instance.IsDirty, while Save and Load clear the per-node dirty flags afterwards.
Imports System.Collections.ObjectModel
Imports Zenletix.SpikemarkCore
Imports ZENLETIX.DataStructures.Tree
Imports ZENLETIX.Logging
Imports System.ComponentModel
Imports System.Collections.Specialized

Namespace ViewModels
    Public Class ShowstopperVM
        Inherits BaseViewModel
        Implements ISettings

#Region "Property: Tree [Observable]"
        ''' <summary>
        ''' Root node; its data is a group named "Head", which Save writes as parentName and Load
        ''' matches by that exact text.
        ''' </summary>
        Private _tree As TreeNode(Of IShowstopperNodeVM)
        Public Property Tree() As TreeNode(Of IShowstopperNodeVM)
            Get
                Return _tree
            End Get
            Protected Set(ByVal value As TreeNode(Of IShowstopperNodeVM))
                _tree = value
                Me.NotifyPropertyChanged("Tree")
                ' Every replacement of the tree, including the ones in the constructor and in
                ' BuildATree, marks the show dirty.
                Show.Instance.IsDirty = True
            End Set
        End Property
#End Region
#Region "Property: NodeGroups [Observable]"
        ''' <summary>
        ''' Group tree nodes in creation order; Load relies on a newly added group being the last
        ''' entry. The setter raises no change notification.
        ''' </summary>
        Private _NodeGroups As ObservableCollection(Of TreeNode(Of IShowstopperNodeVM))
        Public Property NodeGroups As ObservableCollection(Of TreeNode(Of IShowstopperNodeVM))
            Get
                Return _NodeGroups
            End Get
            Set(value As ObservableCollection(Of TreeNode(Of IShowstopperNodeVM)))
                _NodeGroups = value
            End Set
        End Property
#End Region
#Region "Property: AllNodes [Observable]"
        ''' <summary>
        ''' Item tree nodes; after BuildATree the index of each entry equals its item id.
        ''' </summary>
        Private _AllNodes As ObservableCollection(Of TreeNode(Of IShowstopperNodeVM))
        Public Property AllNodes As ObservableCollection(Of TreeNode(Of IShowstopperNodeVM))
            Get
                Return _AllNodes
            End Get
            Set(value As ObservableCollection(Of TreeNode(Of IShowstopperNodeVM)))
                _AllNodes = value
            End Set
        End Property
#End Region

        Public Sub New()
            MyBase.New()
            Me.Tree = New TreeNode(Of IShowstopperNodeVM)(New GroupShowstopperNodeVM("Head"))
            Me.NodeGroups = New ObservableCollection(Of TreeNode(Of IShowstopperNodeVM))
            ' Both collections must exist before BuildATree, which iterates and clears them.
            Me.AllNodes = New ObservableCollection(Of TreeNode(Of IShowstopperNodeVM))
            ' Load places saved groups and positions onto the item nodes, so they exist from the start.
            BuildATree()
        End Sub

        Public Sub AddNewGroupNode(ByVal name As String)
            Dim groupNode As GroupShowstopperNodeVM
            Dim groupTreeNode As TreeNode(Of IShowstopperNodeVM)

            groupNode = New GroupShowstopperNodeVM(name)
            groupNode.Active = True

            ' Only group tree nodes get this callback, which recounts the group when its Status
            ' changes; item tree nodes are built without one.
            groupTreeNode = New TreeNode(Of IShowstopperNodeVM)(groupNode, AddressOf GroupDataPropertyChangedDelegate)

            NodeGroups.Add(groupTreeNode)

            ' New groups always start under the root; Load moves them into a parent group
            ' afterwards.
            Me.Tree.Add(groupTreeNode)

            ' These three handlers must be detached in DeleteGroup and BuildATree with the same
            ' delegates.
            AddHandler groupTreeNode.Children.CollectionChanged, AddressOf HandleGroupNodeChildCollectionChanged
            AddHandler groupTreeNode.PropertyChanged, AddressOf HandleNodePropertyChanged
            AddHandler groupNode.IsDirtyChanged, AddressOf HandleDirtyNodes

            Show.Instance.IsDirty = True
        End Sub

        Public Sub LeaveGroup(node As TreeNode(Of IShowstopperNodeVM))
            Dim newParent As TreeNode(Of IShowstopperNodeVM)

            ' Despite its name, newParent holds the group being left, whose status is recalculated
            ' after the node moves to the root.
            newParent = node.Parent
            node.Parent = Me.Tree
            CalculateGroupNodeStatus(newParent)

            Show.Instance.IsDirty = True
        End Sub

        Public Sub DeleteGroup(node As TreeNode(Of IShowstopperNodeVM))
            Dim parentNode As TreeNode(Of IShowstopperNodeVM)

            ' Detaching first means the dying group raises nothing into this view model while its
            ' children are moved out and it is removed.
            RemoveHandler node.Children.CollectionChanged, AddressOf HandleGroupNodeChildCollectionChanged
            RemoveHandler node.PropertyChanged, AddressOf HandleNodePropertyChanged
            RemoveHandler DirectCast(node.Data, GroupShowstopperNodeVM).IsDirtyChanged, AddressOf HandleDirtyNodes

            ' ToList takes a snapshot because UpdateParent changes node.Children during the loop;
            ' children land in the root, not in the deleted group's own parent.
            For Each child In node.Children.ToList
                child.UpdateParent(Me.Tree)
            Next

            parentNode = node.Parent
            parentNode.Remove(node)

            NodeGroups.Remove(node)

            ' Removals do not trigger HandleGroupNodeChildCollectionChanged, so the former
            ' parent's status is recalculated here.
            CalculateGroupNodeStatus(parentNode)

            Show.Instance.IsDirty = True
        End Sub

        Public Sub BuildATree()
            ' Replacing the root drops all earlier groups and ordering, leaving Load to rebuild
            ' them.
            Tree = New TreeNode(Of IShowstopperNodeVM)(New GroupShowstopperNodeVM("Head"))

            For Each groupTreeNode In NodeGroups
                ' A failure to detach is only logged, so teardown goes on for the remaining nodes.
                Try
                    RemoveHandler groupTreeNode.Children.CollectionChanged, AddressOf HandleGroupNodeChildCollectionChanged
                    RemoveHandler groupTreeNode.PropertyChanged, AddressOf HandleNodePropertyChanged
                    RemoveHandler DirectCast(groupTreeNode.Data, GroupShowstopperNodeVM).IsDirtyChanged, AddressOf HandleDirtyNodes

                Catch ex As Exception
                    ActivityLog.LogInfo(Me, "Group handlers not attached")
                End Try
            Next

            NodeGroups.Clear()

            For Each itemTreeNode In AllNodes
                Try
                    RemoveHandler itemTreeNode.PropertyChanged, AddressOf HandleNodePropertyChanged
                    RemoveHandler DirectCast(itemTreeNode.Data, ShowstopperNodeVM).IsDirtyChanged, AddressOf HandleDirtyNodes
                Catch ex As Exception
                    ActivityLog.LogInfo(Me, "Node handlers not attached")
                End Try
            Next

            AllNodes.Clear()

            ' Bounds are inclusive, so ids 0 through MAX_NODES are created, MAX_NODES + 1 nodes in
            ' all; for MAX_NODES = 3 that is ids 0, 1, 2 and 3.
            For i As Integer = 0 To SpikemarkCore.Showstopper.MAX_NODES 'no more than that many nodes

                Dim node As New ShowstopperNodeVM(i)

                Dim newTreeNode As New TreeNode(Of IShowstopperNodeVM)(node)

                ' Inserting at i right after the clear keeps each index equal to its id; items
                ' start directly under the root in id order.
                AllNodes.Insert(i, newTreeNode)
                Tree.Add(newTreeNode)
                AddHandler newTreeNode.PropertyChanged, AddressOf HandleNodePropertyChanged
                AddHandler node.IsDirtyChanged, AddressOf HandleDirtyNodes

            Next

        End Sub

        ''' <summary>
        ''' Names are compared exactly; with duplicate names the first match wins, and Nothing comes
        ''' back when none matches.
        ''' </summary>
        Private Function GetGroupNodeByName(ByVal name As String) As TreeNode(Of IShowstopperNodeVM)
            Return Me.NodeGroups.FirstOrDefault(Function(node) node.Data.Name = name)
        End Function

        Private Function GetNodeByName(ByVal name As String) As TreeNode(Of IShowstopperNodeVM)
            Return Me.AllNodes.FirstOrDefault(Function(node) node.Data.Name = name)
        End Function

        Private Function GetNodeById(ByVal id As Integer) As TreeNode(Of IShowstopperNodeVM)
            ' Linear search; returns Nothing for an id BuildATree did not create.
            Return Me.AllNodes.FirstOrDefault(Function(node) node.Data.Id = id)
        End Function

        Private Sub HandleGroupNodeChildCollectionChanged(sender As Object, e As NotifyCollectionChangedEventArgs)
            ' Only additions matter, and an addition to any group recalculates every group, not
            ' just the sender.
            If e.Action = NotifyCollectionChangedAction.Add Then
                For Each groupNode In NodeGroups
                    CalculateGroupNodeStatus(groupNode)
                Next
            End If
        End Sub

        Private Sub HandleNodePropertyChanged(ByVal sender As Object, ByVal e As PropertyChangedEventArgs)
            ' Only a change of parent, meaning a move in the tree, marks the show dirty.
            If e.PropertyName = "Parent" Then
                Show.Instance.IsDirty = True
            End If

        End Sub

        Private Sub HandleDirtyNodes(ByVal sender As IPersistable)
            Show.Instance.IsDirty = True
        End Sub

        Private Sub GroupDataPropertyChangedDelegate(sender As TreeNode(Of IShowstopperNodeVM), e As PropertyChangedEventArgs)
            If e.PropertyName = "Status" Then
                ' sender is the group's own tree node, so a change to its Status leads to a
                ' recount of its own children.
                CalculateGroupNodeStatus(sender)
            End If
        End Sub

        ''' <summary>
        ''' An Engaged child makes the group Engaged, and the loop stops at once. Otherwise any Unknown
        ''' child makes it Unknown, and all Clear or no children gives Clear. For example, children
        ''' Clear, Unknown, Clear give Unknown.
        ''' </summary>
        Private Sub CalculateGroupNodeStatus(groupNode As TreeNode(Of IShowstopperNodeVM))
            ' Only direct children are counted; a nested group contributes through its own Status.
            Dim status As ShowstopperNode.ShowstopperNodeStatus = ShowstopperNode.ShowstopperNodeStatus.Clear

            For Each child In groupNode.Children

                If child.Data.Status = ShowstopperNode.ShowstopperNodeStatus.Engaged Then
                    status = ShowstopperNode.ShowstopperNodeStatus.Engaged
                    Exit For
                ElseIf child.Data.Status = ShowstopperNode.ShowstopperNodeStatus.Unknown Then
                    status = ShowstopperNode.ShowstopperNodeStatus.Unknown
                End If
            Next

            ' Head's data is also a GroupShowstopperNodeVM, so the cast holds when the root is
            ' passed in, as LeaveGroup does for a node already at the root.
            DirectCast(groupNode.Data, GroupShowstopperNodeVM).UpdateStatus(status)

        End Sub

        Public Sub Save(writer As System.Xml.XmlWriter) Implements ISettings.Save
            ' Each node becomes one treeNode record in the caller's open element; the
            ' showstopperTree wrapper that Load looks for is not written here.
            Dim nodes As List(Of TreeNode(Of IShowstopperNodeVM)) = Me.Tree.Flatten()

            For Each node In nodes
                Dim parentId, thisId
                parentId = If(node.Parent.Data.Id, "")
                ' If gives empty text when the node's Id has no value.
                thisId = If(node.Data.Id, "")

                writer.WriteStartElement("treeNode")

                ' Parents are saved by name only, so Load can find a parent group only by its
                ' name.
                writer.WriteStartElement("parentName")
                writer.WriteValue(node.Parent.Data.Name)
                writer.WriteEndElement()

                writer.WriteStartElement("orderId")
                writer.WriteValue(node.OrderId)
                writer.WriteEndElement()

                writer.WriteStartElement("myId")
                writer.WriteValue(thisId)
                writer.WriteEndElement()

                writer.WriteStartElement("myName")
                writer.WriteValue(node.Data.Name)
                writer.WriteEndElement()

                writer.WriteEndElement()

            Next
            ' Dirty flags are cleared only after every record is written.
            For Each n In Me.AllNodes
                DirectCast(n.Data, ShowstopperNodeVM).IsDirty = False
            Next
            For Each n In Me.NodeGroups
                DirectCast(n.Data, GroupShowstopperNodeVM).IsDirty = False
            Next

        End Sub

        Public Sub Load(doc As System.Xml.Linq.XDocument) Implements ISettings.Load
            Dim treeRootXmlNodes = doc.Descendants("showstopperTree")
            ' With no showstopperTree element nothing changes, not even the dirty flags.
            If treeRootXmlNodes.Any() Then
                Dim treeRootXNode = treeRootXmlNodes.First()
                Dim treeNodes = treeRootXNode.Descendants("treeNode")
                ' Records are applied in file order onto the tree as it stands, so this expects
                ' the fresh layout from BuildATree; a record matching none of the cases below is
                ' skipped.
                For Each cp As XElement In treeNodes

                    Dim parentName As String = ""
                    Dim myId As Integer = -1
                    Dim myName As String = "" 'groups only
                    Dim orderId As Integer = -1 '-1 for unordered/new nodes

                    XMLHelper.ParseString(parentName, cp.Elements("parentName").Value)
                    XMLHelper.ParseInteger(myId, cp.Elements("myId").Value)
                    XMLHelper.ParseString(myName, cp.Elements("myName").Value)
                    XMLHelper.ParseInteger(orderId, cp.Elements("orderId").Value)

                    ' An item directly under the root: for myId 3 and orderId 0, item 3 is passed
                    ' to Tree.MoveTo with 0 unless its OrderId is already 0 or id 3 does not
                    ' exist.
                    If parentName = "Head" And myId >= 0 Then
                        'we have the case when an existing node changed position in head
                        Dim movedNode As TreeNode(Of IShowstopperNodeVM) = GetNodeById(myId)
                        If movedNode Is Nothing OrElse movedNode.OrderId = orderId Then
                            Continue For
                        End If
                        Tree.MoveTo(orderId, movedNode)

                    ElseIf myName <> "" And myId < 0 Then
                        'we have a newly loaded group node
                        AddNewGroupNode(myName)
                        ' AddNewGroupNode appends to NodeGroups, so the last entry is the group
                        ' just made.
                        Dim newGroup As TreeNode(Of IShowstopperNodeVM) = Me.NodeGroups(Me.NodeGroups.Count - 1)

                        ' A group whose parent group has not been loaded yet, or has no match by
                        ' name, stays at the root in its appended place with no reordering.
                        If parentName <> "Head" Then
                            Dim groupParent As TreeNode(Of IShowstopperNodeVM)
                            groupParent = GetGroupNodeByName(parentName)
                            If Not groupParent Is Nothing Then
                                ' The group is taken out of the root before joining its parent so
                                ' it sits in only one place.
                                Tree.Remove(newGroup)
                                groupParent.Add(newGroup)
                                groupParent.MoveTo(orderId, newGroup)
                            End If
                        Else
                            Tree.MoveTo(orderId, newGroup)
                        End If

                    ElseIf myName <> "" And myId >= 0 And parentName <> "Head" Then
                        'The case when a node is moved into a group
                        Dim oldGroup As TreeNode(Of IShowstopperNodeVM), toBeMoved As TreeNode(Of IShowstopperNodeVM)
                        ' Items inside a group are matched by name rather than id, and the first
                        ' item or group with that name is used.
                        oldGroup = GetGroupNodeByName(parentName)
                        toBeMoved = GetNodeByName(myName)

                        ' Both lookups must succeed, otherwise the record is ignored and the item
                        ' stays where it was.
                        If Not toBeMoved Is Nothing AndAlso Not oldGroup Is Nothing Then
                            toBeMoved.Parent = oldGroup
                            oldGroup.MoveTo(orderId, toBeMoved)

                        End If

                    End If
                Next

                ' AddNewGroupNode and the moves above set dirty flags, so the node flags are
                ' cleared afterwards; Show.Instance.IsDirty stays set.
                For Each n In Me.AllNodes
                    DirectCast(n.Data, ShowstopperNodeVM).IsDirty = False
                Next
                For Each n In Me.NodeGroups
                    DirectCast(n.Data, GroupShowstopperNodeVM).IsDirty = False
                Next
            End If

        End Sub

    End Class
End Namespace
