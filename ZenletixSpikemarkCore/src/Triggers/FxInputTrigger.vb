' Loads the executee when a chosen input, numbered 1 to 4, on an Fx changes to Activated while the
' trigger is running. Setting Fx moves a PropertyChanged subscription from the old Fx to the new
' one. HandleFxPropertyChanged filters each event by WatchInput and by the name of the changed
' property. On a match it sets _triggerHappened and loads through the execution strategy, unless
' _executedGoable is set. Go with no Fx completes the trigger straight away. Stagehand removal and
' the previous-node search both compare Fx by reference.
Imports ZENLETIX.Logging
Imports Zenletix.SpikemarkCore.GoableCollections

Namespace Triggers
Public Class FxInputTrigger
    Inherits BaseTrigger

#Region "Class Data"
    Private _fx As Fx
    ''' <summary>
    ''' Starts at 0 until it is set. No Select Case branch matches 0, so an unset trigger never
    ''' fires from input events.
    ''' </summary>
    Private _watchInput As Integer
#End Region

#Region "Constructors"
    Public Sub New(guid As Guid, executionStrategy As BaseTriggerExecutionStrategy)
        MyBase.New(guid, executionStrategy, New TriggerExecuteeCollection())
    End Sub

    Public Sub New(fx As Fx, newExecutor As IGoable, newExecutee As IGoable)
        MyBase.New(newExecutor, newExecutee, New TriggerExecuteeCollection())
        Me.Fx = fx
    End Sub

    Public Sub New(fx As Fx, newExecutor As IGoable, newExecutee As IGoable, newStrategy As BaseTriggerExecutionStrategy)
        MyBase.New(newExecutor, newExecutee, newStrategy, New TriggerExecuteeCollection())
        Me.Fx = fx
    End Sub
#End Region

#Region "Properties"
    Public Shadows ReadOnly Property Children As TriggerExecuteeCollection
        Get
            Return DirectCast(Executees, TriggerExecuteeCollection)
        End Get
    End Property

    Property Fx As Fx
        Set(value As Fx)
            ' Assigning the same instance again does nothing, which avoids subscribing twice.
            If _fx IsNot value Then
                If _fx IsNot Nothing Then
                    ' Unsubscribes from the replaced Fx so its input changes no longer reach this
                    ' trigger.
                    RemoveHandler _fx.PropertyChanged, AddressOf HandleFxPropertyChanged
                End If
                _fx = value
                If _fx IsNot Nothing Then
                    AddHandler _fx.PropertyChanged, AddressOf HandleFxPropertyChanged
                End If
                IsDirty = True
                NotifyPropertyChanged(NameOf(Fx))
                RaiseTreeIsUpdatingEvent()
            End If
        End Set
        Get
            Return _fx
        End Get
    End Property

    Property WatchInput As Integer
        Set(value As Integer)
            ' The equality test runs before clamping. With 4 already stored, setting 7 still
            ' clamps to 4 and raises notifications again.
            If _watchInput = value Then Return
            ' Clamps into 1..4. For example, 0 becomes 1 and 9 becomes 4.
            If value < 1 Then
                value = 1
            End If
            If value > 4 Then
                value = 4
            End If
            _watchInput = value
            IsDirty = True
            NotifyPropertyChanged(NameOf(WatchInput))
            RaiseTreeIsUpdatingEvent()
        End Set
        Get
            Return _watchInput
        End Get
    End Property

    Public Overrides ReadOnly Property Name As String
        Get
            If Fx Is Nothing Then
                Return "Fx Input Trigger"
            Else
                Return $"{Fx} Input Trigger ({Guid})"
            End If
        End Get
    End Property

    Public Overrides Property TotalTime As Double
        Set(value As Double)
            'Do Nothing
        End Set
        Get
            ' Always reports zero, and the setter discards any value.
            Return 0
        End Get
    End Property
#End Region

#Region "Public Methods"
    Public Overrides Sub Go()
        ' The base Go runs first. Without an Fx there is nothing to watch, so the trigger is
        ' marked complete rather than left waiting.
        MyBase.Go()
        If Fx Is Nothing Then
            ActivityLog.LogInfo("Input Trigger", "No fx set")
            State.EndComplete()
            Return
        End If
    End Sub

    Public Overrides Sub CopyFrom(otherGoable As IGoable)
        ' A source of any other type is ignored and nothing is copied.
        Dim otherFxInputTrigger = TryCast(otherGoable, FxInputTrigger)
        If otherFxInputTrigger Is Nothing Then
            Return
        End If
        Fx = otherFxInputTrigger.Fx
        ' Goes through the setter, so the copied value is clamped the same way and raises
        ' notifications.
        WatchInput = otherFxInputTrigger.WatchInput
    End Sub

    Public Overrides Function Duplicate(Optional newExecutor As IGoable = Nothing) As IGoable
        Dim duplicateExectuee As IGoable = Executee.Duplicate()
        ' The duplicate shares the same Fx instance. Its strategy is bound to the duplicated
        ' executee, so its loads act on the copy.
        Return New FxInputTrigger(Fx, newExecutor, duplicateExectuee, New IndependentExecutionStrategy(duplicateExectuee)) With {
            .WatchInput = WatchInput
        }
    End Function

    Public Overrides Function ShouldBeRemovedByStagehand(stagehand As Stagehand) As Boolean
        If Fx Is Nothing Then
            Return False
        End If
        ' Reference comparison. The result is True only when the given stagehand is this trigger's
        ' own Fx instance.
        Return Fx Is stagehand
    End Function
#End Region

#Region "Private Methods"
    Private Sub HandleFxPropertyChanged(sender As Object, e As System.ComponentModel.PropertyChangedEventArgs)
        ' Events are dropped unless the trigger is running, so an input activated before Go does
        ' not count.
        If Not State.IsRunning Then
            Return
        End If
        Select Case WatchInput
            Case 1
                ' Both the property name and the new value must match. Input2State changing while
                ' input 1 is watched is ignored, and so is Input1State changing to any state other
                ' than Activated.
                If e.PropertyName = NameOf(Fx.Input1State) AndAlso
                   Fx.Input1State = Stagehand.SwitchState.Activated Then

                    _triggerHappened = True
                End If
            Case 2
                If e.PropertyName = NameOf(Fx.Input2State) AndAlso
                   Fx.Input2State = Stagehand.SwitchState.Activated Then

                    _triggerHappened = True
                End If
            Case 3
                If e.PropertyName = NameOf(Fx.Input3State) AndAlso
                   Fx.Input3State = Stagehand.SwitchState.Activated Then

                    _triggerHappened = True
                End If
            Case 4
                If e.PropertyName = NameOf(Fx.Input4State) AndAlso
                   Fx.Input4State = Stagehand.SwitchState.Activated Then

                    _triggerHappened = True
                End If
        End Select

        ' Loads through the strategy, which acts on the executee the strategy was built with. The
        ' load is skipped once _executedGoable is set.
        If _triggerHappened And Not _executedGoable Then
            _executionStrategy.DoLoad()
        End If
    End Sub

    Protected Overrides Function RecursivePreviousNodeSearchCriteriaMatch(other As BaseGoable) As Boolean
        Dim othertrigger As FxInputTrigger = TryCast(other, FxInputTrigger)
        If othertrigger Is Nothing Then
            Return False
        End If
        ' Two Fx input triggers match when they watch the same Fx instance, whatever input each
        ' one watches.
        Return othertrigger.Fx Is Fx
    End Function
#End Region
End Class
End Namespace
