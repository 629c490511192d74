' Runs a chosen Motor operation on one target motor. Its executee collection is always empty.
' Unless a list is passed in, the actionable list comes from ActionablePool.GetActionableMethods
' for Motor. DoExecution invokes the stored delegate with TargetMotor, and Duplicate builds a copy
' that shares the same list.
Imports Zenletix.SpikemarkCore.GoableCollections
Namespace SpikemarkActions
    Public Class MotorMethodAction
        Inherits BaseSpikemarkAction(Of Motor)
        Public Sub New()
            Me.New(CType(Nothing, Motor))
        End Sub

        Public Sub New(targetMotor As Motor)
            MyBase.New(New GoableCollection(New Type() {}), Guid.NewGuid())
            _actionableList = ActionablePool.GetActionableMethods(Of Motor)()
            ' This sets the field directly, so unlike the Guid constructor it raises no
            ' TargetMotor notice and no tree-updating event.
            _targetMotor = targetMotor
            ExecuteUpdate = Nothing
        End Sub

        Public Sub New(targetMotor As Motor, actionableList As IActionableList(Of Motor))
            MyBase.New(New GoableCollection(New Type() {}), Guid.NewGuid())
            _targetMotor = targetMotor
            ExecuteUpdate = Nothing
            Me._actionableList = actionableList
        End Sub

        Public Sub New(targetMotor As Motor, id As Guid)
            MyBase.New(New GoableCollection(New Type() {}), id)
            Me.TargetMotor = targetMotor
            ExecuteUpdate = Nothing
            Me._actionableList = ActionablePool.GetActionableMethods(Of Motor)()
        End Sub

        Private _targetMotor As Motor
        Public Property TargetMotor As Motor
            Get
                Return _targetMotor
            End Get
            Set(value As Motor)
                ' Compared by reference; assigning the same motor raises nothing.
                If value IsNot _targetMotor Then
                    _targetMotor = value
                    NotifyPropertyChanged("TargetMotor")
                    RaiseTreeIsUpdatingEvent()
                End If
            End Set
        End Property

        Public Overrides ReadOnly Property Name As String
            Get
                If TargetMotor Is Nothing Then
                    Return "Motor Method Action"
                Else
                    Return String.Format("{0} Method Action", TargetMotor.Name)
                End If
            End Get
        End Property

        ''' <summary>
        ''' Copies the motor and re-selects the same actionable with a Nothing value, so the other
        ''' action's value is not carried over. Any other kind of goable is ignored.
        ''' </summary>
        Public Overrides Sub CopyFrom(ByVal otherGoable As IGoable)
            Dim asPropertyAction = TryCast(otherGoable, MotorMethodAction)

            If asPropertyAction IsNot Nothing Then
                TargetMotor = asPropertyAction.TargetMotor

                Me.SetProperty(asPropertyAction.SetActionableName, Nothing)
            End If
        End Sub

        Public Overrides Function Duplicate(Optional newExecutor As IGoable = Nothing) As IGoable
            ' The copy is given the current list so it resolves names against it. Executor is then
            ' overwritten even when newExecutor is Nothing.
            Dim newMotorMethod = New MotorMethodAction(TargetMotor, _actionableList)
            newMotorMethod.CopyFrom(Me)
            newMotorMethod.Executor = newExecutor
            Return newMotorMethod
        End Function

        Public Overrides Sub AddToSequenceStep(ByVal sequenceStep As SequenceStep)
            sequenceStep.AddMotorMethodAction(Me)
        End Sub

        ''' <summary>
        ''' Go ignores this result, so with no delegate or no motor the action still completes,
        ''' having done nothing.
        ''' </summary>
        Protected Overrides Function DoExecution() As Boolean
            If ExecuteUpdate Is Nothing Then
                Return False
            ElseIf TargetMotor Is Nothing Then
                Return False
            Else
                ExecuteUpdate.Invoke(TargetMotor)
                Return True
            End If
        End Function
    End Class
End Namespace
