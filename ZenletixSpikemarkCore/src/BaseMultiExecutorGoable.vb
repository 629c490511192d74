' Keeps a set of secondary executors alongside the single Executor inherited from BaseGoable, and
' handles their property changes as if they came from that executor. AddSecondaryExecutor and
' RemoveSecondaryExecutor pair each list change with subscribing or unsubscribing to
' PropertyChanged and then call ExecutorChanged, so the list and the subscriptions stay in step.
Imports Zenletix.SpikemarkCore.GoableCollections
Imports ZENLETIX.DataStructures

Public MustInherit Class BaseMultiExecutorGoable
	Inherits BaseGoable
	Implements IMultiExecutorGoable

	Sub New(executeesCollection As IGoableCollection, Optional guid As Guid = Nothing)
		MyBase.New(executeesCollection, guid)

	End Sub

	Protected _secondaryExecutors As New UniqueObservableList(Of IGoable)

	Public Function SecondaryExecutorCount() As Integer
		Return Me._secondaryExecutors.Count
	End Function

	Public Function AddSecondaryExecutor(executor As IGoable) As Boolean Implements IMultiExecutorGoable.AddSecondaryExecutor
		' The primary executor and any executor already listed are refused with False, so no
		' executor gets its handler attached twice.
		If (executor Is Me.Executor) Or (Me._secondaryExecutors.Contains(executor)) Then
			Return False
		Else
			Me._secondaryExecutors.Add(executor)
			' subscribe to the executor's property changes
			AddHandler executor.PropertyChanged, AddressOf HandleSecondaryExecutorPropertyChanged

			' notify
			Me.ExecutorChanged()
			Return True
		End If
	End Function

	Public Function RemoveSecondaryExecutor(executor As IGoable) As Boolean Implements IMultiExecutorGoable.RemoveSecondaryExecutor
		If Not Me._secondaryExecutors.Contains(executor) Then
			Return False
		Else
			Me._secondaryExecutors.Remove(executor)
			' unsubscribe from the executor's property changes
			RemoveHandler executor.PropertyChanged, AddressOf HandleSecondaryExecutorPropertyChanged

			' notify
			Me.ExecutorChanged()
			Return True
		End If
	End Function

	Public Function IsSecondaryExecutor(executor As IGoable) As Boolean Implements IMultiExecutorGoable.IsSecondaryExecutor
		Return Me._secondaryExecutors.Contains(executor)
	End Function

	''' <summary>
	''' Changes from secondary executors reuse the primary executor's handler; a subclass overrides
	''' this to treat them separately.
	''' </summary>
	Protected Overridable Sub HandleSecondaryExecutorPropertyChanged(sender As Object, e As System.ComponentModel.PropertyChangedEventArgs)
		Me.HandleExecutorPropertyChanged(sender, e)
	End Sub
End Class
