' Contract for anything placed in a cue list: a named, Guid-identified, timed unit with
' acceleration and deceleration ramps, a state object, and load, go, soft-stop and e-stop
' commands. Each goable has one Executor and a collection of Executees, and the utility functions
' search that structure by type, order, ancestry and branch. It inherits dirty tracking from
' IPersistable, ordering from IComparable and change notification from INotifyPropertyChanged. It
' adds events for state changes, state calculation and tree updates.
Imports Zenletix.SpikemarkCore.GoableStates
Imports Zenletix.SpikemarkCore.GoableCollections


''' <summary>
''' This is the interface for any object that can be put into a cue list.
''' </summary>
Public Interface IGoable
    Inherits IPersistable
    Inherits IComparable(Of IGoable)
    Inherits ComponentModel.INotifyPropertyChanged

    ReadOnly Property Guid As Guid
    ReadOnly Property Name As String
    Property TotalTime As Double
    ''' <summary>
    ''' TimeRemaining has no setter here, unlike TotalTime; UpdateTimeRemaining is the member named
    ''' for refreshing it.
    ''' </summary>
    ReadOnly Property TimeRemaining As Double
    ReadOnly Property ParagraphDescription As String


    ''' <summary>
    ''' Helps establish the order of goables in the treeview. Lower = earlier.
    ''' </summary>
    ReadOnly Property GroupingOrder As GoableGroupingOrder

    Property AccelRampTime As Double
    Property DecelRampTime As Double

    ReadOnly Property StartTime As Double
    ReadOnly Property EndTime As Double

    Property State As BaseGoableState

    ''' <summary>
    ''' Executor is a single goable while Executees is a collection, so each goable has one executor
    ''' and any number of executees.
    ''' </summary>
    Property Executor As IGoable
    Property Executees As IGoableCollection

    Sub Load()
    Sub Unload()
    Sub Go()
    Sub SoftStop()
    Sub EStopHappened()
    Sub UpdateTimeRemaining()
    Sub CopyFrom(otherGoable As IGoable)
    Function Duplicate(Optional newExecutor As IGoable = Nothing) As IGoable
    Function GetTotalTimeFromCurrentPosition() As Double

    Event StateChanged(sender As IGoable)

    Event CalculatingState(sender As IGoable)

    Event TreeIsUpdating(sender As IGoable)

    ' Utility Functions
    Function GetFirstOfType(Of T As BaseGoable)(headNode As BaseGoable, comparisonNode As BaseGoable) As T
    Function GetLastOfType(Of T As BaseGoable)(headNode As BaseGoable, comparisonNode As BaseGoable) As T
    ''' <summary>
    ''' These generic helpers constrain T to the BaseGoable class rather than IGoable, so their
    ''' nodes and results are base-class instances.
    ''' </summary>
    Function GetOrderedListOfGoables(Of T As BaseGoable)(Optional head As BaseGoable = Nothing) As IEnumerable(Of T)
    ''' <summary>
    ''' The found node comes back through the ByRef previousNode, and the Boolean return reports the
    ''' outcome.
    ''' </summary>
    Function GetPreviousGoable(Of T As BaseGoable)(searchNode As BaseGoable, node As BaseGoable, ByRef previousNode As BaseGoable) As Boolean
    Function GetExecutorOfType(Of T As BaseGoable)(node As BaseGoable) As T
    Function GetChildrenOfType(Of T As BaseGoable)() As IEnumerable(Of T)
    Function GetAncestorsOfType(Of T As BaseGoable)(goable As T) As IEnumerable(Of T)
    Function GetBranchesWithoutMyExecutor() As IEnumerable(Of IEnumerable(Of IGoable))
    Function GetMotorSpeedScalingFactor() As Double

    Function CalculateStateWithOutChild(childToIgnore As IGoable) As BaseGoableState
    Function CalculateTotalTimeWithoutChild(childToIgnore As IGoable) As Double
    Function UniquenessCheck(otherGoable As IGoable) As Boolean
    Sub RemoveChildrenByStagehand(stagehand As Stagehand)
    Function ShouldBeRemovedByStagehand(stagehand As Stagehand) As Boolean
    Sub ResetState()
    Function GetHead() As IGoable

End Interface
