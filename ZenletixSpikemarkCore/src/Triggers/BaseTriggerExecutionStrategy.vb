Namespace Triggers
''' <summary>
''' Subclasses decide how a trigger acts on the step it runs: DoLoad loads that step and DoGo starts
''' it, once the trigger's criteria are met.
''' </summary>
Public MustInherit Class BaseTriggerExecutionStrategy

    Public MustOverride ReadOnly Property StrategyType As String

    ''' <summary>
    ''' Queries the state of the step through which this strategy is 
    ''' executing.
    ''' </summary>
    ''' <returns>
    ''' True if the subordinate Goable is loaded and false
    ''' otherwise.
    ''' </returns>
    ''' <remarks>
    ''' Trigger state can be a combination of the loaded or unloaded state
    ''' of the member through which this strategy executes and the 
    ''' state of the strategy.
    ''' </remarks>
    Public MustOverride Function IsLoaded() As Boolean
    Public MustOverride Sub DoLoad()
    Public MustOverride Sub DoGo()

    Public Delegate Sub FireTriggerCriteriaMetEvent()
End Class
End Namespace
