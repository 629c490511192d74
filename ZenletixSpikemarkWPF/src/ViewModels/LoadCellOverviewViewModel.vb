' Mirrors the motor view models from a stagehand list and exposes load totals and extremes across
' them for display. The constructor copies each MotorVM already present and then follows the
' list's Add, Remove and Reset changes. Each mirrored motor's load cell view model is watched, and
' a CurrentWeight change re-raises all summary properties. MaxWeight, MinWeight and WeightDelta
' read the motors cached by the last MaxMotor and MinMotor reads.
Imports System.Collections.ObjectModel
Imports System.Collections.Specialized
Imports System.ComponentModel
Imports ZENLETIX.DataStructures
Imports Zenletix.SpikemarkCore

Namespace ViewModels
Public Class LoadCellOverviewViewModel
    Inherits BaseViewModel

    ''' <summary>
    ''' Only MotorVM items of this list reach Motors; other stagehand types are ignored.
    ''' </summary>
    Private ReadOnly _stagehands As UniqueObservableList(Of Stagehands.StagehandVM)
    Private ReadOnly _selectionManager As IStagehandSelectionManager

    Private _motors As New ObservableCollection(Of Stagehands.MotorVM)

    ''' <summary>
    ''' Set by the MaxMotor and MinMotor getters; Nothing until they run or while Motors is empty.
    ''' </summary>
    Private _maxMotor As Stagehands.MotorVM
    Private _minMotor As Stagehands.MotorVM

    Public Sub New(ByVal stagehandSource As UniqueObservableList(Of Stagehands.StagehandVM), selectionManager As IStagehandSelectionManager)
        MyBase.New(False)

        _stagehands = stagehandSource
        _selectionManager = selectionManager

        For Each currentStagehand As Stagehands.StagehandVM In _stagehands
            Dim currentMotor As Stagehands.MotorVM = TryCast(currentStagehand, Stagehands.MotorVM)
            If currentMotor IsNot Nothing Then
                Call AddMotor(currentMotor)
            End If
        Next

        ' Subscribed after the initial copy, so motors already listed are added exactly once.
        AddHandler _stagehands.CollectionChanged, AddressOf HandleStagehandsCollectionChanged
    End Sub

    Public Property Motors As ObservableCollection(Of Stagehands.MotorVM)
        Get
            Return _motors
        End Get
        Set(value As ObservableCollection(Of Stagehands.MotorVM))
            If value Is _motors Then Return
            _motors = value
            NotifyPropertyChanged("Motors")
        End Set
    End Property

    Public ReadOnly Property TotalWeight As String
        Get
            ' Sums ScaledValue over all motors, giving 0 when there are none, before formatting.
            Return Doubles.OneDecimalDouble(Motors.ToList().Sum(Function(motor) motor.BackingMotor.LoadCell.ScaledValue))
        End Get
    End Property

    Public ReadOnly Property MaxMotor() As Stagehands.MotorVM
        Get
            ' Descending order puts the heaviest first, and an empty list gives Nothing. Ties keep
            ' Motors order because the sort is stable. Each read refreshes the cached motor.
            _maxMotor = (From motor In Motors.ToList() Order By motor.BackingMotor.LoadCell.ScaledValue Descending Select motor).FirstOrDefault()
            Return _maxMotor
        End Get
    End Property

    Public ReadOnly Property MinMotor() As Stagehands.MotorVM
        Get
            ' Ascending order, so the lightest motor is cached for MinWeight and WeightDelta.
            _minMotor = (From motor In Motors.ToList() Order By motor.BackingMotor.LoadCell.ScaledValue Select motor).FirstOrDefault()
            Return _minMotor
        End Get
    End Property

    Public ReadOnly Property MaxWeight() As String
        Get
            If _maxMotor Is Nothing Then Return ""
            Return _maxMotor.LoadCellVM.CurrentWeight
        End Get
    End Property

    Public ReadOnly Property MinWeight() As String
        Get
            If _minMotor Is Nothing Then Return ""
            Return _minMotor.LoadCellVM.CurrentWeight
        End Get
    End Property

    Public ReadOnly Property WeightDelta() As String
        Get
            If _maxMotor Is Nothing Then Return ""
            If _minMotor Is Nothing Then Return ""
            ' Example: a cached max of 20.0 and min of 5.5 pass 14.5 to OneDecimalDouble.
            Return Doubles.OneDecimalDouble(_maxMotor.BackingMotor.LoadCell.ScaledValue - _minMotor.BackingMotor.LoadCell.ScaledValue)
        End Get
    End Property

    Public Sub ChangeSelection(ByVal motorVm As Stagehands.MotorVM)
        _selectionManager.SelectedStagehand = motorVm
    End Sub

    Private Sub AddMotor(ByVal motorVM As Stagehands.MotorVM)
        _motors.Add(motorVM)
        ' A CurrentWeight notification from this load cell view model refreshes the summary
        ' values.
        AddHandler motorVM.LoadCellVM.PropertyChanged, AddressOf HandleLoadCellVmPropertyChanged
        Call UpdateLoadValues()
    End Sub

    Private Sub RemoveMotor(ByVal motorVm As Stagehands.MotorVM)
        _motors.Remove(motorVm)
        RemoveHandler motorVm.LoadCellVM.PropertyChanged, AddressOf HandleLoadCellVmPropertyChanged
        Call UpdateLoadValues()
    End Sub

    Private Sub HandleLoadCellVmPropertyChanged(sender As Object, e As PropertyChangedEventArgs)
        If e.PropertyName = "CurrentWeight" Then
            Call UpdateLoadValues()
        End If
    End Sub

    ''' <summary>
    ''' MaxMotor and MinMotor come first because the weight properties depend on the motors those
    ''' getters cache.
    ''' </summary>
    Private Sub UpdateLoadValues()
        NotifyPropertyChanged("MaxMotor")
        NotifyPropertyChanged("MinMotor")
        NotifyPropertyChanged("TotalWeight")
        NotifyPropertyChanged("MaxWeight")
        NotifyPropertyChanged("MinWeight")
        NotifyPropertyChanged("WeightDelta")
    End Sub

    Private Sub HandleStagehandsCollectionChanged(sender As Object, e As NotifyCollectionChangedEventArgs)
        ' Non-motor stagehands are skipped on every action.
        If e.Action = NotifyCollectionChangedAction.Add Then
            For Each currentStagehand In e.NewItems
                Dim motor As Stagehands.MotorVM = TryCast(currentStagehand, Stagehands.MotorVM)
                If motor IsNot Nothing Then
                    Call AddMotor(motor)
                End If
            Next
        End If

        If e.Action = NotifyCollectionChangedAction.Remove Then
            For Each currentStagehand In e.OldItems
                Dim motor As Stagehands.MotorVM = TryCast(currentStagehand, Stagehands.MotorVM)
                If motor IsNot Nothing Then
                    Call RemoveMotor(motor)
                End If
            Next
        End If

        If e.Action = NotifyCollectionChangedAction.Reset Then
            ' Reset supplies no OldItems, so each motor held here is detached. The copy lets
            ' RemoveMotor change _motors during the loop.
            For Each motor As Stagehands.MotorVM In _motors.ToList()
                Call RemoveMotor(motor)
            Next
            _motors.Clear()
        End If
    End Sub

End Class
End Namespace
