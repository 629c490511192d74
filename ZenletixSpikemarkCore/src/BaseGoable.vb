' Provides the abstract base for nodes in an execution tree, where each node points up to its
' Executor and holds its children in an Executees collection. Timing flows down the tree: a node
' starts when its executor ends, so StartTime and EndTime follow the executor's EndTime through a
' PropertyChanged subscription. Change information flows up: when children are added to or removed
' from Executees, their events are hooked or unhooked, and their property, dirty, state and
' tree-updating notifications are re-raised on this node. Tree queries begin at the root found by
' GetHead and walk the tree either with a queue or by collecting root-to-leaf branches. Commands
' such as ResetState, SoftStop and EStopHappened are pushed down to every child, while Go, Load
' and Unload are handed to the current state object.
Imports System.ComponentModel
Imports System.Collections.Specialized
Imports Zenletix.SpikemarkCore.GoableStates
Imports System.Text
Imports Zenletix.SpikemarkCore.GoableCollections
Imports ZENLETIX.Logging

''' <summary>
''' A goable is an item that can execute. It can have children that execute.
''' It has a state. It can tree through its ancestor heirarchy to figure stuff out
''' like it's starttime, it's executor that determines things like is my time allocation
''' reasonable, is my starttime before my executor's startime and so on. Then there is
''' the fact that a goable can show up on a goable view, that's part of what the
''' "visible in node view" stuff is all about.
''' </summary>
Partial Public MustInherit Class BaseGoable
    Inherits PersistableComponent
    Implements IGoable


#Region "Declarations"
    Public Event StateChanged(sender As IGoable) Implements IGoable.StateChanged
    Public Event CalculatingState(sender As IGoable) Implements IGoable.CalculatingState
    Public Event TreeIsUpdating(sender As IGoable) Implements IGoable.TreeIsUpdating

    Protected MustOverride Function RecursivePreviousNodeSearchCriteriaMatch(other As BaseGoable) As Boolean

#End Region

#Region "Construction/initialization"
    ''' <summary>
    ''' Executees is assigned first so its CollectionChanged handler is attached before any child
    ''' can be added. A Guid parameter left out arrives as Guid.Empty, so both an omitted and an
    ''' explicitly empty Guid get a freshly generated one. A new node starts out dirty.
    ''' </summary>
    Public Sub New(executeesCollection As IGoableCollection, Optional guid As Guid = Nothing)
        Executees = executeesCollection
        If guid = Guid.Empty Then
            _guid = Guid.NewGuid()
        Else
            _guid = guid
        End If
        IsDirty = True
    End Sub
#End Region

#Region "Generic properties: some of these need overrides"
    Protected _paragraphDescription As String = ""
    Public Overridable Property ParagraphDescription As String Implements IGoable.ParagraphDescription
        Get
            Return _paragraphDescription
        End Get
        Protected Set(ByVal value As String)
            ' PropertyChanged is raised only when the text actually changes, so rebuilding an
            ' identical description from the children raises no notification.
            If value <> _paragraphDescription Then
                _paragraphDescription = value
                NotifyPropertyChanged("ParagraphDescription")
            End If
        End Set
    End Property

    Public MustOverride ReadOnly Property GroupingOrder As GoableGroupingOrder Implements IGoable.GroupingOrder
    Public MustOverride ReadOnly Property Name As String Implements IGoable.Name
    Public MustOverride Property TotalTime As Double Implements IGoable.TotalTime

    ''' <summary>
    ''' Goables without a countdown of their own have nothing left to run.
    ''' </summary>
    Public Overridable ReadOnly Property TimeRemaining As Double Implements IGoable.TimeRemaining
        Get
            Return 0
        End Get
    End Property

    ''' <summary>
    ''' The root has no executor and starts at 0; any other node starts at the moment its executor
    ''' ends.
    ''' </summary>
    Public Overridable ReadOnly Property StartTime As Double Implements IGoable.StartTime
        Get
            If Executor Is Nothing Then Return 0
            Return Executor.EndTime
        End Get
    End Property

    ''' <summary>
    ''' The base keeps no ramp time: the getter always returns 0 and the setter discards the value,
    ''' here and for DecelRampTime.
    ''' </summary>
    Public Overridable Property AccelRampTime As Double Implements IGoable.AccelRampTime
        Get
            Return 0
        End Get
        Set(ByVal value As Double)
        End Set
    End Property

    Public Overridable Property DecelRampTime As Double Implements IGoable.DecelRampTime
        Get
            Return 0
        End Get
        Set(ByVal value As Double)
        End Set
    End Property

    Private _guid As Guid
    Public ReadOnly Property Guid As Guid Implements IGoable.Guid
        Get
            Return _guid
        End Get
    End Property

    ''' <summary>
    ''' For example, an executor ending at 5 with this node's TotalTime of 3 gives StartTime 5 and
    ''' EndTime 8.
    ''' </summary>
    Public Overridable ReadOnly Property EndTime As Double Implements IGoable.EndTime
        Get
            Return StartTime + TotalTime
        End Get
    End Property

    Protected _state As BaseGoableState
    Public Overridable Property State() As BaseGoableState Implements IGoable.State
        Get
            Return _state
        End Get
        Set(ByVal value As BaseGoableState)
            ' Nothing and a state equal to the current one are ignored. StateChanged is raised
            ' before PropertyChanged("State"), so parents that re-raise StateChanged hear about
            ' the change first.
            If value Is Nothing Then Return
            If value.Equals(_state) Then Return
            ActivityLog.LogTrace(Me, $"Changing state from {_state} to {value}")
            _state = value
            RaiseEvent StateChanged(Me)
            NotifyPropertyChanged("State")
        End Set
    End Property

    Private _executor As IGoable
    Public Overridable Property Executor() As IGoable Implements IGoable.Executor
        Get
            Return _executor
        End Get
        Set(ByVal value As IGoable)
            ' Assigning the same non-null executor does nothing, but assigning Nothing always runs
            ' the full swap. The old executor's PropertyChanged is unhooked before the new one is
            ' hooked, so StartTime tracks only the current executor.
            If value IsNot Nothing AndAlso value.Equals(_executor) Then Return
            If _executor IsNot Nothing Then
                RemoveHandler _executor.PropertyChanged, AddressOf HandleExecutorPropertyChanged
            End If
            ActivityLog.LogTrace(Me, $"Changing executor from {_executor} to {value}")
            _executor = value
            If _executor IsNot Nothing Then
                AddHandler _executor.PropertyChanged, AddressOf HandleExecutorPropertyChanged
            End If
            ExecutorChanged()
            NotifyPropertyChanged("Executor")
        End Set
    End Property

    ''' <summary>
    ''' Pushes the refresh down to every child in turn; overrides can add their own countdown before
    ''' or after the recursion.
    ''' </summary>
    Public Overridable Sub UpdateTimeRemaining() Implements IGoable.UpdateTimeRemaining
        For Each item As IGoable In Executees
            item.UpdateTimeRemaining()
        Next
    End Sub

    ''' <summary>
    ''' Throws ArgumentException when the type is not allowed in this collection, when the node is
    ''' already a child, or when any existing child's UniquenessCheck rejects it. Nothing is moved
    ''' unless all three checks pass.
    ''' </summary>
    Public Overridable Sub MoveGoableToMe(goable As IGoable)
        If goable Is Nothing Then Return
        If Not Executees.IsGoableAllowed(goable) Then Throw New ArgumentException("Type not allowed")
        If Executees.Contains(goable) Then Throw New ArgumentException("Item already exists")
        For Each kid As IGoable In Executees.ToList
            If Not kid.UniquenessCheck(goable) Then Throw New ArgumentException("Item already exists")
        Next
        If goable.Executor IsNot Nothing Then
            ' Removing the node from its previous parent's collection fires that parent's
            ' ChildRemoved, which unhooks its handlers before Add hooks this parent's handlers.
            goable.Executor.Executees.Remove(goable)
        End If
        Executees.Add(goable)
    End Sub

    Private _executees As IGoableCollection
    Public Property Executees() As IGoableCollection Implements IGoable.Executees
        Get
            Return _executees
        End Get
        Set(ByVal value As IGoableCollection)
            ' Nothing and the same collection are ignored. The handler is attached after the
            ' assignment, so it only sees Add and Remove events raised afterwards and not the
            ' items already in the new collection.
            If value Is Nothing OrElse value.Equals(_executees) Then Exit Property
            If _executees IsNot Nothing Then
                RemoveHandler _executees.CollectionChanged, AddressOf ChildrenCollectionChanged
            End If
            _executees = value
            AddHandler _executees.CollectionChanged, AddressOf ChildrenCollectionChanged
            NotifyPropertyChanged("Executees")
        End Set
    End Property

#End Region

#Region "Goable tree manipulations"

    ''' <summary>
    ''' Returns a list of goables in a pre-order traversal order.
    ''' </summary>
    ''' <typeparam name="T">The type of goable to return. </typeparam>
    ''' <param name="head">The object at which to start. The default is from the top of the tree.</param>
    Public Function GetOrderedListOfGoables(Of T As BaseGoable)(Optional head As BaseGoable = Nothing) As IEnumerable(Of T) Implements IGoable.GetOrderedListOfGoables
        ' Despite the summary, the walk uses a queue, so nodes come out level by level. For
        ' example, with head A having children B and C, B having D and C having E, the result is
        ' A, B, C, D, E, filtered to those of type T.
        Dim toBeProcessed As New Queue(Of IGoable)
        If head Is Nothing Then
            toBeProcessed.Enqueue(GetHead)
        Else
            toBeProcessed.Enqueue(head)
        End If
        Dim toBeReturned As New List(Of T)
        Do Until toBeProcessed.Count = 0
            Dim currentIGoable = toBeProcessed.Dequeue
            Dim currentGoable = TryCast(currentIGoable, T)
            If currentGoable IsNot Nothing Then
                toBeReturned.Add(currentGoable)
            End If
            For Each subgoable As IGoable In currentIGoable.Executees
                toBeProcessed.Enqueue(subgoable)
            Next
        Loop
        Return toBeReturned
    End Function

    ''' <summary>
    ''' Returns the next expression of type T preceding the specified node.
    ''' </summary>
    ''' <param name="node">The next expression begging searched for relative to this node.</param>
    ''' <param name="previousNode">The next expression of type preceding the specified node.</param>
    ''' <returns>If the search hit the search node then there is no previous node</returns>
    Public Function GetPreviousGoable(Of T As BaseGoable)(searchNode As BaseGoable, node As BaseGoable, ByRef previousNode As BaseGoable) _
        As Boolean Implements IGoable.GetPreviousGoable
        ' Walks level by level from node. Every matching T seen before searchNode overwrites
        ' previousNode, so when searchNode is reached the result is True and previousNode holds
        ' the last match before it. If searchNode is never reached the result is False. If no
        ' match is found, previousNode is left exactly as the caller passed it in.
        Dim toBeProcessed As New Queue(Of BaseGoable)
        toBeProcessed.Enqueue(node)
        Do Until toBeProcessed.Count = 0
            Dim currentNode = toBeProcessed.Dequeue
            If currentNode Is searchNode Then Return True
            Dim currentT = TryCast(currentNode, T)
            ' The match criterion is evaluated by this instance (Me), not by the node being
            ' visited, so the subclass of Me decides which candidates count.
            If currentT IsNot Nothing AndAlso RecursivePreviousNodeSearchCriteriaMatch(currentT) Then
                If currentNode IsNot searchNode Then previousNode = currentNode
            End If
            For Each subgoable As BaseGoable In currentNode.Executees
                toBeProcessed.Enqueue(subgoable)
            Next
        Loop
        Return False
    End Function

    ''' <summary>
    ''' Searches backwards through the goable tree for a given type of executor.
    ''' </summary>
    ''' <param name="node">The child node from which to begin the search.  Because the search moves from child to parent,
    ''' the next node that is searched is node.Executor.</param>
    ''' <typeparam name="T">Type of executor to find.</typeparam>
    ''' <returns>The first executor of type T, or Nothing if no such object is found.</returns>
    Public Function GetExecutorOfType(Of T As BaseGoable)(node As BaseGoable) As T Implements IGoable.GetExecutorOfType
        ' The node itself is returned when it is already of type T. Otherwise the search climbs
        ' one executor at a time and returns Nothing once it passes the root.
        If node Is Nothing Then Return Nothing
        Dim typedNode = TryCast(node, T)
        If typedNode IsNot Nothing Then Return typedNode
        If node.Executor Is Nothing Then Return Nothing
        If node.Executor IsNot Nothing AndAlso node.Executor IsNot Nothing Then
            Return GetExecutorOfType(Of T)(node.Executor)
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' The base accepts every candidate; MoveGoableToMe calls this on each existing child, so a
    ''' subclass returning False there blocks the move.
    ''' </summary>
    Public Overridable Function UniquenessCheck(otherGoable As IGoable) As Boolean Implements IGoable.UniquenessCheck
        Return True
    End Function

    Public Function GetFirstOfType(Of T As BaseGoable)(headNode As BaseGoable, comparisonNode As BaseGoable) As T Implements IGoable.GetFirstOfType
        ' Candidates are gathered level by level under headNode and filtered by comparisonNode's
        ' criterion. The earliest survivor in that order is returned, or Nothing when no node of
        ' type T matches.
        Dim myOrderedList As List(Of T) = headNode.GetOrderedListOfGoables(Of T)(headNode) _
            .ToList
        If myOrderedList.Count = 0 Then Return Nothing
        Dim matches = myOrderedList.Where(Function(node) comparisonNode.RecursivePreviousNodeSearchCriteriaMatch(node)).ToList

        If matches.Count = 0 Then
            Return Nothing
        End If
        Return matches.First
    End Function

    Public Function GetLastOfType(Of T As BaseGoable)(headNode As BaseGoable, comparisonNode As BaseGoable) _
        As T Implements IGoable.GetLastOfType
        If headNode Is Nothing Then Return Nothing
        ' Same gathering and filtering as GetFirstOfType, but it returns the last match in level
        ' order, and it also returns Nothing for a missing headNode.
        Dim myOrderedList As List(Of T) = headNode.GetOrderedListOfGoables(Of T)(headNode).ToList
        If myOrderedList.Count = 0 Then Return Nothing
        Dim matches = myOrderedList.Where(Function(node) comparisonNode.RecursivePreviousNodeSearchCriteriaMatch(node)).ToList
        If matches.Count = 0 Then
            Return Nothing
        End If
        Return matches.Last

    End Function

    ' For debugging
    Public Sub PrintTree(node As BaseGoable, Optional level As Integer = 0)
        ' Depth-first dump with two spaces of indent per level; for example, a node at level 2
        ' prints four spaces, then "(2) ", then its name.
        Console.WriteLine(New String(" "c, level * 2) & "(" & level & ") " & node.Name.ToString)
        For Each child As BaseGoable In node.Executees
            PrintTree(child, level + 1)
        Next
    End Sub

    Public Function GetChildrenOfType(Of T As BaseGoable)() As IEnumerable(Of T) Implements IGoable.GetChildrenOfType
        ' Every root-to-leaf branch below Me is collected, so the flattened sequence contains Me
        ' and each descendant, with shared upper nodes repeated once per branch.
        Dim goableBranches As New List(Of List(Of IGoable))
        Dim currentBranch As New List(Of IGoable)
        RecursivelyGetBranches(Me, currentBranch, goableBranches)

        Dim allBranchesFlattenedIntoOneSequence As IEnumerable(Of IGoable) = FlattenBranches(goableBranches)
        ' The HashSet collapses those repeats, so each matching node, including Me when it is a T,
        ' appears once.
        Dim collectionOfMatchingGoables As New HashSet(Of T)

        For Each iGoable In allBranchesFlattenedIntoOneSequence
            Dim tGoable = TryCast(iGoable, T)
            If tGoable IsNot Nothing Then
                collectionOfMatchingGoables.Add(tGoable)
            End If
        Next

        Return collectionOfMatchingGoables
    End Function

    Public Function GetAncestorsOfType(Of T As BaseGoable)(goable As T) As IEnumerable(Of T) Implements IGoable.GetAncestorsOfType
        ' Takes every node on branches from the root that avoid this node's executor and collects
        ' their direct children of type T. For example, with root H having children P (the
        ' executor) and Q, and Q having child R, the kept branch is H, Q, R, and the result is
        ' drawn from P, Q and R. The goable parameter does not affect the result.
        Dim allAncestorGoables As IEnumerable(Of IGoable) = FlattenBranches(GetBranchesWithoutMyExecutor)
        Dim collectionOfMatchingGoables As New HashSet(Of T)
        For Each iGoable In allAncestorGoables
            If iGoable IsNot Executor Then
                For Each subIGoable As IGoable In iGoable.Executees
                    Dim tGoable = TryCast(subIGoable, T)
                    If tGoable IsNot Nothing Then
                        collectionOfMatchingGoables.Add(tGoable)
                    End If
                Next
            End If
        Next
        Return collectionOfMatchingGoables
    End Function

    Public Function GetBranchesWithoutMyExecutor() As IEnumerable(Of IEnumerable(Of IGoable)) Implements IGoable.GetBranchesWithoutMyExecutor
        ' Branches run from the root to each leaf. When Me is the root, Executor is Nothing, no
        ' branch contains it, and every branch is kept.
        Dim goableBranches As New List(Of List(Of IGoable))
        Dim currentBranch As New List(Of IGoable)
        RecursivelyGetBranches(GetHead, currentBranch, goableBranches)
        Return (From branch In goableBranches Where Not branch.Contains(Executor)).ToList
    End Function

    Public Function GetNearestMatchingDescendentOfType(Of T As BaseGoable)() As T
        Dim toBeProcessed As New Queue(Of BaseGoable)
        toBeProcessed.Enqueue(GetHead)
        ' The walk starts at the root, and matching begins only once Me has been dequeued. From
        ' then on it covers every node dequeued later in level order, including later siblings and
        ' nodes in other branches, not only Me's own descendants. Me itself is excluded.
        Dim startProcessing As Boolean = False
        Do Until toBeProcessed.Count = 0
            Dim currentNode = toBeProcessed.Dequeue
            If currentNode Is Me Then startProcessing = True
            Dim currentT = TryCast(currentNode, T)
            If currentT IsNot Nothing Then
                If RecursivePreviousNodeSearchCriteriaMatch(currentT) And
                    Not currentT Is Me And
                    startProcessing Then
                    Return currentT
                End If
            End If
            For Each subgoable As BaseGoable In currentNode.Executees
                toBeProcessed.Enqueue(subgoable)
            Next
        Loop
        Return Nothing
    End Function

    Public Overridable Function GetMotorSpeedScalingFactor() As Double Implements IGoable.GetMotorSpeedScalingFactor
        ' The root supplies 1. Every other node defers to its executor, so the value comes from
        ' the nearest override up the chain.
        If Executor Is Nothing Then
            Return 1
        Else
            Return Executor.GetMotorSpeedScalingFactor
        End If
    End Function

    Public Overridable Sub ResetState() Implements IGoable.ResetState
        ' Like SoftStop and EStopHappened below, it recurses through every child, so a call on the
        ' root reaches the whole tree.
        For Each item As IGoable In Executees
            item.ResetState()
        Next
    End Sub

    Private Sub RecursivelyGetBranches(node As IGoable, currentBranch As List(Of IGoable),
                                       result As List(Of List(Of IGoable)))
        ' currentBranch works as a shared stack. Each leaf stores a copy of it, and each node is
        ' popped after its subtree is visited. For example, A with leaf children B and C yields
        ' the branches [A, B] and [A, C]. A node with no children yields the single branch [node].
        currentBranch.Add(node)
        If node.Executees.Count = 0 Then
            ' This branch has no more expressions. For each branch in the return value, there must be only one
            ' expression with no executees.
            result.Add(New List(Of IGoable)(currentBranch))
        Else
            For Each expr As IGoable In node.Executees
                RecursivelyGetBranches(expr, currentBranch, result)
            Next
        End If
        ' Without this removal, nodes from earlier sibling subtrees would leak into later
        ' branches.
        currentBranch.Remove(node)
    End Sub

    Private Function FlattenBranches(tree As IEnumerable(Of IEnumerable(Of IGoable))) As IEnumerable(Of IGoable)
        Return tree.SelectMany(Function(branch) branch)
    End Function

    Public Function GetHead() As IGoable Implements IGoable.GetHead
        ' Follows Executor links until one is Nothing; a node without an executor is its own head.
        Dim currentGoable As IGoable = Me
        Do Until currentGoable.Executor Is Nothing
            currentGoable = currentGoable.Executor
        Loop
        Return currentGoable
    End Function

    Public Overridable Sub Go() Implements IGoable.Go
        ' Behaviour depends entirely on the current state object, so State must be set before Go,
        ' Load or Unload is called.
        _state.BeginGo()
    End Sub

    Public Overridable Sub Load() Implements IGoable.Load
        _state.BeginLoad()
    End Sub

    Public Overridable Sub Unload() Implements IGoable.Unload
        _state.BeginUnload()
    End Sub

    Public Overridable Sub SoftStop() Implements IGoable.SoftStop
        For Each kid In Executees
            kid.SoftStop()
        Next
    End Sub

    Public Overridable Sub EStopHappened() Implements IGoable.EStopHappened
        For Each kid As IGoable In Executees
            kid.EStopHappened()
        Next
    End Sub

    Public Overridable Sub RemoveChildrenByStagehand(stagehand As Stagehand) Implements IGoable.RemoveChildrenByStagehand
        ' Iterates over a snapshot so removals do not disturb the enumeration. Removed children
        ' are not descended into, and kept children prune their own subtrees.
        For Each goable As IGoable In Executees.ToList
            If goable.ShouldBeRemovedByStagehand(stagehand) Then
                Executees.Remove(goable)
            Else
                goable.RemoveChildrenByStagehand(stagehand)
            End If
        Next
    End Sub

    Public Overridable Function ShouldBeRemovedByStagehand(stagehand As Stagehand) As Boolean Implements IGoable.ShouldBeRemovedByStagehand
        Return False
    End Function

    Public Overridable Function GetTotalTimeFromCurrentPosition() As Double Implements IGoable.GetTotalTimeFromCurrentPosition
        Return TotalTime
    End Function

#End Region

#Region "Comparison and state determination"
    Public Function CompareTo(other As IGoable) As Integer Implements IComparable(Of IGoable).CompareTo
        ' Ordering uses StartTime alone, so two different nodes that start at the same moment
        ' compare as 0.
        If StartTime < other.StartTime Then
            Return -1
        ElseIf StartTime > other.StartTime Then
            Return 1
        Else
            Return 0
        End If
    End Function

    ''' <summary>
    ''' Calculates the state of the parent expression as if childToIgnore didn't exist. This is a simpler replacement for
    ''' calculate state.
    ''' </summary>
    ''' <param name="childToIgnore"></param>
    Public Overridable Function CalculateStateWithOutChild(childToIgnore As IGoable) As BaseGoableState Implements IGoable.CalculateStateWithOutChild
        ' The base has no state to compute and returns Nothing; subclasses that aggregate child
        ' states supply the real result.
        Return Nothing
    End Function

    Public Overridable Function CalculateTotalTimeWithoutChild(childToIgnore As IGoable) As Double Implements IGoable.CalculateTotalTimeWithoutChild
        Return 0
    End Function

#End Region

#Region "Logic to handle changes in child goables"

    Protected Overridable Function ConstructParagraphDescription() As String
        ' For example, a node named Cue whose children describe themselves as a and b produces
        ' "Cue:", then " a" and " b", each on a new line.
        Dim SB As New StringBuilder()
        SB.Append(Name)
        SB.Append(":")
        For Each Expr In Executees
            SB.Append(ControlChars.NewLine)
            SB.Append($" {Expr.ParagraphDescription}")
        Next
        Return SB.ToString
    End Function

    Protected Overridable Sub ExecutorChanged()
    End Sub

#Region "Executor Events"
    Protected Overridable Sub HandleExecutorPropertyChanged(sender As Object, e As PropertyChangedEventArgs)
        ' StartTime equals the executor's EndTime, and EndTime is derived from StartTime, so both
        ' notifications are raised when the executor's EndTime changes.
        If e.PropertyName = "EndTime" Then NotifyPropertyChanged("StartTime")
        If e.PropertyName = "EndTime" Then NotifyPropertyChanged("EndTime")
        If e.PropertyName = "State" Then HandleExecutorStateChange()
    End Sub

    Protected Overridable Sub HandleExecutorStateChange()

    End Sub

#End Region

#Region "Logic to add and remove children of the goablegroup"

    Protected Overridable Sub ChildAdded(child As IGoable)
        ' All four events are hooked here so changes in the child reach this node. A new child can
        ' change TotalTime and the tree shape, so those notifications and the dirty flag follow.
        AddHandler child.PropertyChanged, AddressOf ChildPropertyChanged
        AddHandler child.IsDirtyChanged, AddressOf ChildIsDirtyChanged
        AddHandler child.StateChanged, AddressOf ChildStateChanged
        AddHandler child.TreeIsUpdating, AddressOf ChildTreeIsUpdating
        NotifyPropertyChanged("TotalTime")
        RaiseTreeIsUpdatingEvent()
        IsDirty = True
    End Sub

    Protected Overridable Sub ChildRemoved(child As IGoable)
        ' Mirrors ChildAdded so a detached child no longer drives this node's notifications.
        RemoveHandler child.PropertyChanged, AddressOf ChildPropertyChanged
        RemoveHandler child.IsDirtyChanged, AddressOf ChildIsDirtyChanged
        RemoveHandler child.StateChanged, AddressOf ChildStateChanged
        RemoveHandler child.TreeIsUpdating, AddressOf ChildTreeIsUpdating
        NotifyPropertyChanged("TotalTime")
        RaiseTreeIsUpdatingEvent()
        IsDirty = True
    End Sub
#End Region

#Region "Events and handlers for child goables"
    Protected Overridable Sub ChildStateChanged(sender As IGoable)
        ' The child is passed as the sender, so subscribers higher up see which node actually
        ' changed.
        RaiseEvent StateChanged(sender)

    End Sub

    Protected Overridable Sub CalculateState()
        ' The base computes nothing and only announces the recalculation; overrides can derive the
        ' aggregate state.
        RaiseCalculatingStateEvent()
    End Sub

    Protected Sub RaiseCalculatingStateEvent()
        RaiseEvent CalculatingState(Me)
    End Sub

    Protected Overridable Sub ChildTreeIsUpdating(sender As IGoable) ' Handles child.TreeIsUpdating
        ' Like ChildStateChanged, this keeps the originating node as the sender as the event
        ' bubbles toward the root.
        RaiseEvent TreeIsUpdating(sender)
    End Sub

    Protected Sub RaiseTreeIsUpdatingEvent()
        RaiseEvent TreeIsUpdating(Me)
    End Sub

#End Region

    Protected Overridable Sub ChildPropertyChanged(sender As Object, e As PropertyChangedEventArgs)
        ' Child timing changes are re-raised as this node's own, and a changed child description
        ' rebuilds this node's description through the guarded setter.
        If e.PropertyName = "TotalTime" Then NotifyPropertyChanged("TotalTime")
        If e.PropertyName = "TimeRemaining" Then NotifyPropertyChanged("TimeRemaining")
        If e.PropertyName = "ParagraphDescription" Then ParagraphDescription = ConstructParagraphDescription()
        If e.PropertyName = "State" Then CalculateState()
        ' The sender is typed Object, so IsDirty is read late-bound. Only a child becoming dirty
        ' propagates; a child becoming clean never clears this node.
        If e.PropertyName = "IsDirty" AndAlso CType(sender.IsDirty, Boolean) = True Then IsDirty = True
    End Sub

    Protected Overridable Sub ChildIsDirtyChanged(sender As IPersistable)
        If sender.IsDirty Then IsDirty = True
    End Sub

    Private Sub ChildrenCollectionChanged(sender As Object, e As NotifyCollectionChangedEventArgs)
        ' Only Add and Remove are handled. Other actions, such as Replace or Reset, hook and
        ' unhook no handlers.
        If e.Action = NotifyCollectionChangedAction.Add Then
            For Each itm As Object In e.NewItems
                ChildAdded(itm)
            Next
        ElseIf e.Action = NotifyCollectionChangedAction.Remove Then
            For Each itm As Object In e.OldItems
                ChildRemoved(itm)
            Next
        End If
    End Sub

#End Region

#Region "Comparison operators"

    Public Shared Operator =(ByVal left As BaseGoable, ByVal right As BaseGoable) As Boolean
        ' Each of these operators goes through CompareTo, so = means an equal StartTime and not
        ' the same object; the tree walks above use Is for identity.
        Return left.CompareTo(right) = 0
    End Operator

    Public Shared Operator <>(ByVal left As BaseGoable, ByVal right As BaseGoable) As Boolean
        Return left.CompareTo(right) <> 0
    End Operator

    Public Shared Operator <(ByVal left As BaseGoable, ByVal right As BaseGoable) As Boolean
        Return left.CompareTo(right) < 0
    End Operator

    Public Shared Operator >(ByVal left As BaseGoable, ByVal right As BaseGoable) As Boolean
        Return left.CompareTo(right) > 0
    End Operator

    Public Shared Operator <=(ByVal left As BaseGoable, ByVal right As BaseGoable) As Boolean
        Return left.CompareTo(right) <= 0
    End Operator

    Public Shared Operator >=(ByVal left As BaseGoable, ByVal right As BaseGoable) As Boolean
        Return left.CompareTo(right) >= 0
    End Operator

#End Region

    Public MustOverride Sub CopyFrom(otherGoable As IGoable) Implements IGoable.CopyFrom

    Public MustOverride Function Duplicate(Optional newExecutor As IGoable = Nothing) As IGoable Implements IGoable.Duplicate

End Class
