Namespace Triggers
''' <summary>
''' Chained trigger execution: fires the trigger as soon as it is loaded
''' </summary>
Public Class ChainedExecutionStrategy : Inherits BaseTriggerExecutionStrategy

    Private ReadOnly _fireTriggerCriteriaMetEvent As FireTriggerCriteriaMetEvent

    Public Overrides ReadOnly Property StrategyType As String
        Get
            Return "Chained"
        End Get
    End Property

    Public Sub New(Optional fireTrigger As FireTriggerCriteriaMetEvent = Nothing)
        _fireTriggerCriteriaMetEvent = fireTrigger
    End Sub

    ''' <summary>
    ''' Always True, whether or not DoLoad has run.
    ''' </summary>
    Public Overrides Function IsLoaded() As Boolean
        Return True
    End Function

    Public Overrides Sub DoLoad()
        ' With no callback supplied, loading does nothing.
        If _fireTriggerCriteriaMetEvent IsNot Nothing Then
            _fireTriggerCriteriaMetEvent.Invoke()
        End If
    End Sub

    Public Overrides Sub DoGo()
        ' literally do nothing to handle case where we're explicitly setting the behavior
    End Sub

End Class
End Namespace
