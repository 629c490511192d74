' Keeps a collection of motor-movement view models in step with an OldGroupMovement's children.
' The constructor wraps the existing children through CreateChildren, then subscribes to the
' children collection so that later Add and Remove notifications add or remove matching view
' models. A child gets a view model only if it is an OldMotorMovement and the stagehand provider
' returns a view model for its stagehand, which is then cast to MotorVM. Removal finds the view
' model by comparing movement IDs within a 0.001 tolerance.
Imports System.Collections.ObjectModel
Imports System.Collections.Specialized
Imports Zenletix.SpikemarkCore
Imports Zenletix.SpikemarkCore.Persistence.V2.Models
Imports Zenletix.SpikemarkWPF.Models
Imports Zenletix.SpikemarkWPF.ViewModels.Stagehands

Namespace ViewModels.Movements
''' <summary>
''' A ViewModel containing a collection of viewmodels of motor moves which are handled simultaneously.
''' </summary>
Public Class MotorGroupMovementVM
    Inherits OldMovementVM

#Region " Declarations "
    Private ReadOnly _stagehandProvider As IStagehandVMProvider
    Private ReadOnly _backingOldGroupMove As OldGroupMovement
    Private ReadOnly _backingStagehandVm As MotorGroupVM
#End Region

#Region " Constructors "

    Public Sub New(ByVal grpMove As OldGroupMovement, ByVal grpVm As MotorGroupVM,
                   ByVal stagehandProvider As IStagehandVMProvider, ByVal authProvider As IAuthorizationProvider)
        MyBase.New(grpMove, authProvider)
        _backingOldGroupMove = grpMove
        _backingStagehandVm = grpVm
        _stagehandProvider = stagehandProvider
        ' The collection must exist before CreateChildren runs, because that method adds to
        ' ChildrenVm.
        _childrenVm = New ObservableCollection(Of OldMotorMovementVM)
        'wrap children movements with appropriate VMs
        CreateChildren(_backingOldGroupMove.Children.ToList)

        ' The handler is attached after the initial wrap, so existing children are not added
        ' twice.
        AddHandler _backingOldGroupMove.Children.CollectionChanged, AddressOf HandleBackingChildrenCollectionChanged
    End Sub

#End Region

#Region " Public Interface "

    Public ReadOnly Property BackingOldGroupMove As OldGroupMovement
        Get
            Return _backingOldGroupMove
        End Get
    End Property

    Public Overrides ReadOnly Property BackingStagehandVm As StagehandVM
        Get
            Return _backingStagehandVm
        End Get
    End Property

    Private _childrenVm As ObservableCollection(Of OldMotorMovementVM)
    Public ReadOnly Property ChildrenVm As ObservableCollection(Of OldMotorMovementVM)
        Get
            Return _childrenVm
        End Get
    End Property

    Private _ActionLabel As String = "moves"
    Public Overrides ReadOnly Property ActionLabel() As String
        Get
            Return _ActionLabel
        End Get
    End Property

    Private _DirectionLabel As String
    Public Overrides ReadOnly Property DirectionLabel() As String
        Get
            Return _DirectionLabel
        End Get
    End Property

    Private _DirectionColor As String
    Public Overrides ReadOnly Property DirectionColor() As String
        Get
            Return _DirectionColor
        End Get
    End Property

    Private Sub CreateChildren(children As IList(Of OldMovement))
        For Each child As OldMovement In children
            If TypeOf child Is OldMotorMovement Then
                ' If the provider returns Nothing, the child is skipped, so ChildrenVm can hold
                ' fewer entries than Children.
                Dim vm As StagehandVM = _stagehandProvider.GetStagehandVmFromStagehand(child.Stagehand)
                If vm IsNot Nothing Then
                    Dim childVm As New OldMotorMovementVM(CType(child, OldMotorMovement), CType(vm, MotorVM), AuthProvider)
                    ChildrenVm.Add(childVm)
                End If
            End If
        Next
    End Sub

    Private Sub RemoveChildren(children As IList(Of OldMovement))
        For Each child As OldMovement In children
            If TypeOf child Is OldMotorMovement Then
                ' If no view model matches, vm is Nothing and the Remove call leaves ChildrenVm
                ' unchanged.
                Dim vm As OldMotorMovementVM = FindVmFromMovement(CType(child, OldMotorMovement))
                ChildrenVm.Remove(vm)
            End If
        Next
    End Sub

    Public Function FindVmFromMovement(ByVal move As OldMotorMovement) As OldMotorMovementVM
        ' The search runs over a ToList snapshot and FirstOrDefault takes the first match; for
        ' example, IDs 5 and 5.0005 match, while 5 and 5.002 do not.
        Return (From vm As OldMotorMovementVM In ChildrenVm.ToList Where Doubles.AreEqual(vm.BackingOldMotorMovement.ID, move.ID, 0.001)).FirstOrDefault
    End Function

#End Region

#Region " Private Methods / Event Handling "

    Private Sub HandleBackingChildrenCollectionChanged(ByVal sender As Object, ByVal e As NotifyCollectionChangedEventArgs)
        ' Only Add and Remove are handled; Replace, Move and Reset notifications leave ChildrenVm
        ' as it is.
        If e.Action = NotifyCollectionChangedAction.Add Then
            ' Cast(Of OldMovement) expects every new item to be an OldMovement; CreateChildren
            ' then filters for motor movements.
            CreateChildren(CType(e.NewItems.Cast(Of OldMovement).ToList, IList(Of OldMovement)))
        End If
        If e.Action = NotifyCollectionChangedAction.Remove Then
            RemoveChildren(CType(e.OldItems.Cast(Of OldMovement).ToList, IList(Of OldMovement)))
        End If
    End Sub

#End Region

End Class
End Namespace
