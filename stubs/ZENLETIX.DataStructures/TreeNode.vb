' Stand-in for the ZENLETIX.DataStructures library (not available): a tree node with observable
' children, written from the callers in the three parts (New(data[, dataChanged]), Data, Parent,
' Children, ChildCount, OrderId, Add, Remove, MoveTo, UpdateParent, Flatten and PropertyChanged).
Imports System.Collections.Generic
Imports System.Collections.ObjectModel
Imports System.ComponentModel

Namespace ZENLETIX.DataStructures.Tree

    ''' <summary>
    ''' A node holding one Data value and an ordered, observable list of child nodes. A node has at
    ''' most one parent; reparenting takes it out of the old parent's children and raises
    ''' PropertyChanged for "Parent".
    ''' </summary>
    Public Class TreeNode(Of T)
        Implements INotifyPropertyChanged

        Private ReadOnly _data As T
        Private ReadOnly _children As New ObservableCollection(Of TreeNode(Of T))()
        Private ReadOnly _dataChanged As Action(Of TreeNode(Of T), PropertyChangedEventArgs)
        Private _parent As TreeNode(Of T)

        Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

        Public Sub New(data As T)
            _data = data
        End Sub

        ''' <summary>
        ''' When data reports PropertyChanged, dataChanged is called with this node and the
        ''' event's arguments.
        ''' </summary>
        Public Sub New(data As T, dataChanged As Action(Of TreeNode(Of T), PropertyChangedEventArgs))
            Me.New(data)
            _dataChanged = dataChanged
            Dim notifier As INotifyPropertyChanged = TryCast(data, INotifyPropertyChanged)
            If notifier IsNot Nothing Then AddHandler notifier.PropertyChanged, AddressOf OnDataPropertyChanged
        End Sub

        Public ReadOnly Property Data As T
            Get
                Return _data
            End Get
        End Property

        Public ReadOnly Property Children As ObservableCollection(Of TreeNode(Of T))
            Get
                Return _children
            End Get
        End Property

        Public ReadOnly Property ChildCount As Integer
            Get
                Return _children.Count
            End Get
        End Property

        ''' <summary>
        ''' Nothing for a root. Setting it is the same as UpdateParent.
        ''' </summary>
        Public Property Parent As TreeNode(Of T)
            Get
                Return _parent
            End Get
            Set(value As TreeNode(Of T))
                UpdateParent(value)
            End Set
        End Property

        ''' <summary>
        ''' The node's index among its parent's children, or -1 for a root.
        ''' </summary>
        Public ReadOnly Property OrderId As Integer
            Get
                If _parent Is Nothing Then Return -1
                Return _parent.Children.IndexOf(Me)
            End Get
        End Property

        ''' <summary>
        ''' Appends child as the last child of this node, taking it from its former parent.
        ''' </summary>
        Public Sub Add(child As TreeNode(Of T))
            child.UpdateParent(Me)
        End Sub

        ''' <summary>
        ''' Takes child out of this node's children; it becomes a root. A node that is not a child
        ''' here is left as it is.
        ''' </summary>
        Public Sub Remove(child As TreeNode(Of T))
            If _children.Remove(child) Then
                child._parent = Nothing
                child.OnPropertyChanged("Parent")
            End If
        End Sub

        ''' <summary>
        ''' Moves child to position index among this node's children. An index past the end moves
        ''' it last; a negative index, or a node that is not a child here, changes nothing.
        ''' </summary>
        Public Sub MoveTo(index As Integer, child As TreeNode(Of T))
            Dim oldIndex As Integer = _children.IndexOf(child)
            If oldIndex < 0 OrElse index < 0 Then Return
            index = Math.Min(index, _children.Count - 1)
            If index <> oldIndex Then _children.Move(oldIndex, index)
        End Sub

        ''' <summary>
        ''' Takes this node from its current parent and appends it to newParent's children
        ''' (Nothing makes it a root).
        ''' </summary>
        Public Sub UpdateParent(newParent As TreeNode(Of T))
            If _parent IsNot Nothing Then _parent._children.Remove(Me)
            _parent = newParent
            If newParent IsNot Nothing Then newParent._children.Add(Me)
            OnPropertyChanged("Parent")
        End Sub

        ''' <summary>
        ''' All nodes below this one, depth first, each parent before its children, in child
        ''' order. This node itself is not included.
        ''' </summary>
        Public Function Flatten() As List(Of TreeNode(Of T))
            Dim nodes As New List(Of TreeNode(Of T))()
            For Each child As TreeNode(Of T) In _children
                nodes.Add(child)
                nodes.AddRange(child.Flatten())
            Next
            Return nodes
        End Function

        Private Sub OnDataPropertyChanged(sender As Object, e As PropertyChangedEventArgs)
            _dataChanged?.Invoke(Me, e)
        End Sub

        Private Sub OnPropertyChanged(propertyName As String)
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
        End Sub

    End Class

End Namespace
