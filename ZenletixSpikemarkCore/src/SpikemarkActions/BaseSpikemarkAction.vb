' Base for actions that, when run, apply one chosen update to an object of type T. A caller picks
' an actionable by name through SetProperty, which asks ActionableList for a matching delegate and
' stores it together with the name and value. A subclass's DoExecution then invokes that delegate.
' Go runs DoExecution and moves the state through EndGo and EndComplete, and TotalTime and
' TimeRemaining are fixed at zero.
Imports Zenletix.SpikemarkCore.GoableStates
Imports Zenletix.SpikemarkCore.GoableStates.Strategies
Imports Zenletix.SpikemarkCore.GoableCollections
Imports ZENLETIX.Logging

Namespace SpikemarkActions
    Public MustInherit Class BaseSpikemarkAction(Of T)
        Inherits BaseGoable
        Protected _setActionableName As String
        Protected _setPropertyValue As Object
        Protected _actionableList As IActionableList(Of T)

        Public Sub New()
            Me.New(New GoableCollection({GetType(Motor)}), Guid.NewGuid())
        End Sub

        Public Sub New(executees As IGoableCollection)
            Me.New(executees, Guid.NewGuid())
        End Sub

        Public Sub New(executees As IGoableCollection, guid As Guid)
            MyBase.New(executees, guid)
            ' Every constructor ends here, so each new action starts in the Idle state with an
            ' executor strategy bound to itself.
            State = New Idle(Me, New GoableExecutorStrategy(Me))
        End Sub

        Public Overrides ReadOnly Property GroupingOrder As GoableGroupingOrder
            Get
                Return GoableGroupingOrder.SpikemarkAction
            End Get
        End Property

        ''' <summary>
        ''' Always zero; assigned values are discarded.
        ''' </summary>
        Public Overrides Property TotalTime As Double
            Get
                Return 0
            End Get
            Set(value As Double)
                ' Do nothing
            End Set
        End Property

        Public Overrides ReadOnly Property TimeRemaining As Double
            Get
                Return 0
            End Get
        End Property

        Public Property SetActionableName As String
            Get
                Return _setActionableName
            End Get
            Protected Set
                ' SetPropertyType and PropInfo are both derived from this name, so their change
                ' notices are raised with it. Setting the same string again raises nothing.
                If value <> _setActionableName Then
                    _setActionableName = value
                    NotifyPropertyChanged("SetActionableName")
                    NotifyPropertyChanged("SetPropertyType")
                    NotifyPropertyChanged("PropInfo")
                End If
            End Set
        End Property

        Public Property SetPropertyValue As Object
            Get
                Return _setPropertyValue
            End Get
            Protected Set(value As Object)
                ' Object.Equals compares boxed values by content, so assigning an equal number
                ' again raises no notice, and two Nothings count as equal.
                If Not Object.Equals(value, _setPropertyValue) Then
                    _setPropertyValue = value
                    NotifyPropertyChanged("SetPropertyValue")
                End If
            End Set
        End Property

        Public ReadOnly Property SetPropertyType As Type
            Get
                ' Nothing until an actionable has been chosen; after that, ActionableList decides
                ' the type.
                If SetActionableName Is Nothing Then
                    Return Nothing
                Else
                    Return GetExpectedTypeForProperty(SetActionableName)
                End If
            End Get
        End Property

        Public Property ActionableList As IActionableList(Of T)
            Get
                Return _actionableList
            End Get
            Set(value As IActionableList(Of T))
                ' Compared by reference, so a different list with the same content still counts as
                ' a change.
                If value IsNot _actionableList Then
                    _actionableList = value
                    NotifyPropertyChanged("ActionableList")
                End If
            End Set
        End Property

        Public ReadOnly Property PropInfo As Reflection.PropertyInfo
            Get
                ' Nothing when either the list or the chosen name is missing.
                If _actionableList Is Nothing Then
                    Return Nothing
                ElseIf SetActionableName Is Nothing Then
                    Return Nothing
                Else
                    Return _actionableList.GetPropertyInfo(SetActionableName)
                End If
            End Get
        End Property

        Public Overrides Sub Load()
            MyBase.Load()
            State.EndLoad()
        End Sub

        ''' <summary>
        ''' The Boolean from DoExecution is not checked, so an action that did nothing still passes
        ''' through EndGo and EndComplete. Only ArgumentException, which includes
        ''' ArgumentNullException, is caught and logged, and both state steps are then skipped.
        ''' Other exceptions propagate.
        ''' </summary>
        Public Overrides Sub Go()
            MyBase.Go()
            Try
                DoExecution()
                State.EndGo()
                State.EndComplete()
            Catch ex As ArgumentException
                ActivityLog.LogException(ex)
            End Try
        End Sub

        Public MustOverride Sub AddToSequenceStep(sequenceStep As SequenceStep)

        Protected MustOverride Function DoExecution() As Boolean

        ''' <summary>
        ''' Matches only this exact instance; another action with identical settings does not match.
        ''' </summary>
        Protected Overrides Function RecursivePreviousNodeSearchCriteriaMatch(other As BaseGoable) As Boolean
            Dim asMotorMethod As BaseSpikemarkAction(Of T) = TryCast(other, BaseSpikemarkAction(Of T))

            If asMotorMethod Is Nothing Then
                Return False
            Else
                Return asMotorMethod Is Me
            End If
        End Function

        ''' <summary>
        ''' If the list returns no delegate for this name and value, nothing changes and the earlier
        ''' selection stays. Otherwise the delegate, name and value are replaced together, followed
        ''' by one tree-updating event.
        ''' </summary>
        Public Overridable Sub SetProperty(propertyName As String, value As Object)
            Dim updateFunc As Action(Of T) = ActionableList.GetExecuteFunction(propertyName, value)

            If updateFunc IsNot Nothing Then
                ExecuteUpdate = updateFunc
                SetActionableName = propertyName
                SetPropertyValue = value
                RaiseTreeIsUpdatingEvent()
            End If
        End Sub

        Public Overridable Function GetActionableNames() As List(Of String)
            If ActionableList Is Nothing Then
                Return New List(Of String)
            Else
                Return ActionableList.ActionableNames
            End If
        End Function

        ''' <summary>
        ''' SetPropertyType reads its type through this method, so overriding it changes that
        ''' property as well.
        ''' </summary>
        Public Overridable Function GetExpectedTypeForProperty(propertyName As String) As Type
            Return ActionableList.GetExpectedValueType(propertyName)
        End Function

        ''' <summary>
        ''' Once the delegate is Nothing, MotorMethodAction's DoExecution does nothing. Unlike
        ''' SetProperty, this raises no tree-updating event.
        ''' </summary>
        Public Overridable Sub ClearUpdateFunction()
            ExecuteUpdate = Nothing
            SetActionableName = Nothing
            SetPropertyValue = Nothing
        End Sub

        Private _ExecuteUpdate As Action(Of T)
        ''' <summary>
        ''' Assigning this raises no change notice; only the name and value report changes.
        ''' </summary>
        Protected Property ExecuteUpdate As Action(Of T)
            Get
                Return _ExecuteUpdate
            End Get
            Set(value As Action(Of T))
                _ExecuteUpdate = value
            End Set
        End Property
    End Class
End Namespace
