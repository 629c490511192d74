' Copies load-cell values into the stagehand for each selected motor that has a connected load
' cell. It watches the selection collection and keeps PropertyChanged handlers on each selected
' motor's LoadCellVM, so CanExecute is re-checked when a load cell changes. The command is enabled
' only if at least one motor is selected and every selected motor's load cell is connected.
Imports System.ComponentModel
Imports Zenletix.SpikeMarkCore
Imports Zenletix.SpikemarkCore.Auth.Aspects
Imports Zenletix.SpikemarkWPF.Commands.MotorCommands
Imports Zenletix.SpikemarkWPF.ViewModels.Stagehands

Namespace Commands.StagehandCommands
    Public Class AcceptStagehandLoadCellConfig
        Inherits SecuredCommand

        Private ReadOnly _selectionManager As ViewModels.IStagehandSelectionManager

        ''' <summary>
        ''' Records which motor view models currently carry a LoadCellVM handler. A Reset event
        ''' supplies no OldItems, so this list is the only way to detach them.
        ''' </summary>
        Private ReadOnly _subscribedMotors As New List(Of MotorVM)

        Private _Name As String = "Accept Stagehand Load Cell Config"

        Public Sub New(selectionManager As ViewModels.IStagehandSelectionManager)
            _selectionManager = selectionManager
            ' The tracking list starts empty. Motors that are already selected when the command is
            ' built get LoadCellVM handlers only after a later Add or Reset.
            AddHandler _selectionManager.SelectedStagehands.CollectionChanged, AddressOf StagehandSelectionChanged
        End Sub


        Protected Overrides ReadOnly Property Name As String
            Get
                Return _Name
            End Get
        End Property

        Protected Overrides Function SecureCanExecute(parameter As Object) As Boolean
            ' If no motor view model is selected, the command is disabled before any load cell is
            ' inspected.
            If Not _selectionManager.SelectedStagehands.Any(Function(vm) TypeOf (vm) Is MotorVM) Then
                Return False
            End If

            Dim stagehands = StagehandVM.GetStagehands(_selectionManager.SelectedStagehands.Where(Function(vm) TypeOf (vm) Is MotorVM).ToList)
            ' Each returned stagehand is converted to Motor, and one disconnected load cell
            ' disables the whole command. For example, with two motors selected where the second
            ' is disconnected, this returns False.
            For Each stagehand As Motor In stagehands
                If Not stagehand.LoadCell.IsConnected Then
                    Return False
                End If
            Next

            Return True
        End Function

        <AuthorizationAspect(PermissionName:="Accept Stagehand Load Cell Config")>
        Protected Overrides Sub SecureExecute(parameter As Object)
            ZENLETIX.Logging.ActivityLog.LogInfo("Accept Load Cell Config Command", "Execute")

            Dim stagehands = StagehandVM.GetStagehands(_selectionManager.SelectedStagehands.Where(Function(vm) TypeOf (vm) Is MotorVM).ToList)
            For Each stagehand In stagehands
                Dim motorStagehand As Motor = TryCast(stagehand, Motor)
                ' Connection is checked again here because it may have changed since CanExecute
                ' ran. Disconnected or non-motor entries are skipped silently.
                If motorStagehand IsNot Nothing AndAlso motorStagehand.LoadCell.IsConnected Then
                    motorStagehand.LoadCell.AcceptStagehandValues()
                End If
            Next

        End Sub

        ''' <summary>
        ''' Replace and Move actions change no subscriptions here, but they still fall through to
        ''' raise CanExecuteChanged.
        ''' </summary>
        Private Sub StagehandSelectionChanged(sender As Object, e As Specialized.NotifyCollectionChangedEventArgs)
            ' Only Add, Remove and Reset change subscriptions, but CanExecuteChanged is raised for every
            ' action.
            If e.Action = Specialized.NotifyCollectionChangedAction.Add Then
                For Each vm As Object In e.NewItems
                    Dim mVm As MotorVM = TryCast(vm, MotorVM)
                    If mVm IsNot Nothing Then
                        AddHandler mVm.LoadCellVM.PropertyChanged, AddressOf HandleSelectedItemPropertyChanged
                        _subscribedMotors.Add(mVm)
                    End If
                Next
            End If

            If e.Action = Specialized.NotifyCollectionChangedAction.Remove Then
                For Each vm As Object In e.OldItems
                    Dim mVm As MotorVM = TryCast(vm, MotorVM)
                    If mVm IsNot Nothing Then
                        RemoveHandler mVm.LoadCellVM.PropertyChanged, AddressOf HandleSelectedItemPropertyChanged
                        _subscribedMotors.Remove(mVm)
                    End If
                Next
            End If

            If e.Action = Specialized.NotifyCollectionChangedAction.Reset Then
                ' On Reset, every tracked handler is detached first. The list is then rebuilt from
                ' the current selection, so no view model ends up with two handlers.
                For Each mVm As MotorVM In _subscribedMotors
                    RemoveHandler mVm.LoadCellVM.PropertyChanged, AddressOf HandleSelectedItemPropertyChanged
                Next
                _subscribedMotors.Clear()
                For Each mVm As MotorVM In _selectionManager.SelectedStagehands.OfType(Of MotorVM)()
                    AddHandler mVm.LoadCellVM.PropertyChanged, AddressOf HandleSelectedItemPropertyChanged
                    _subscribedMotors.Add(mVm)
                Next
            End If

            RaiseCanExecuteChanged(Nothing, Nothing)
        End Sub

        Private Sub HandleSelectedItemPropertyChanged(sender As Object, e As PropertyChangedEventArgs)
            ' Every LoadCellVM property change except IsLoadCellAttached triggers re-evaluation.
            If e.PropertyName <> "IsLoadCellAttached" Then
                RaiseCanExecuteChanged(Nothing, Nothing)
            End If
        End Sub

        ''' <summary>
        ''' Returns the application's dispatcher when My.Application exists; otherwise it returns
        ''' the dispatcher of the calling thread.
        ''' </summary>
        Private Shared Function GetADispatcher() As System.Windows.Threading.Dispatcher
            If My.Application IsNot Nothing Then
                Return My.Application.Dispatcher
            Else
                Return System.Windows.Threading.Dispatcher.CurrentDispatcher
            End If
        End Function

    End Class

End Namespace
