' Acts directly on the single step given to its constructor. DoLoad and DoGo call that step's Load
' and Go, and do nothing when no step was given. IsLoaded reads the step's State.
Imports ZENLETIX.Logging

Namespace Triggers
Public Class IndependentExecutionStrategy
    Inherits BaseTriggerExecutionStrategy

#Region "Class Data"
    Private _sequenceStep As IGoable
#End Region

#Region "Constructors"
    ''' <summary>
    ''' The duplicated trigger types pass their duplicated executee here.
    ''' </summary>
    Public Sub New(Optional sequenceStep As IGoable = Nothing)
        _sequenceStep = sequenceStep
    End Sub
#End Region

#Region "Properties"
    Public Overrides ReadOnly Property StrategyType As String
        Get
            Return "Independent"
        End Get
    End Property
#End Region

#Region "Public Methods"
    Public Overrides Function IsLoaded() As Boolean
        Return _sequenceStep.State.IsLoaded
    End Function

    Public Overrides Sub DoLoad()
        If _sequenceStep IsNot Nothing Then
            _sequenceStep.Load()
        End If
    End Sub

    Public Overrides Sub DoGo()
        If _sequenceStep IsNot Nothing Then
            _sequenceStep.Go()
        End If
    End Sub
#End Region

End Class
End Namespace
