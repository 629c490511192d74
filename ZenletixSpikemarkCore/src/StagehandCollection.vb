Imports System.Collections.ObjectModel
Imports System.Collections.Specialized

''' <summary>
''' The stagehands of a show. Besides CollectionChanged it raises one event per stagehand added or
''' removed, StagehandCollectionReset when it is cleared, and MotorAddedToGroup /
''' MotorRemovedFromGroup when the motors of a group in it change. Motors inside groups are found
''' by the lookups as well (GetById, GetBySpike, DeeplyFindMotorByName).
''' </summary>
Public Class StagehandCollection
    Inherits ObservableCollection(Of Stagehand)
    Implements IMotorGroupProvider

    Public Event StagehandAdded(ByVal sender As Stagehand)
    Public Event StagehandRemoved(ByVal sender As Stagehand)
    Public Event MotorAddedToGroup(ByVal sender As Motor)
    Public Event MotorRemovedFromGroup(ByVal sender As Motor)
    Public Event StagehandCollectionReset()

    ''' <summary>
    ''' True while a connect-all is under way; opening or starting a show waits for it.
    ''' </summary>
    Public Property IsConnectingToAll As Boolean

#Region " Collection changes "

    Protected Overrides Sub InsertItem(ByVal index As Integer, ByVal item As Stagehand)
        MyBase.InsertItem(index, item)
        AttachGroup(item)
        RaiseEvent StagehandAdded(item)
    End Sub

    Protected Overrides Sub RemoveItem(ByVal index As Integer)
        Dim item As Stagehand = Me(index)
        MyBase.RemoveItem(index)
        DetachGroup(item)
        RaiseEvent StagehandRemoved(item)
    End Sub

    Protected Overrides Sub ClearItems()
        For Each item As Stagehand In Me
            DetachGroup(item)
        Next
        MyBase.ClearItems()
        RaiseEvent StagehandCollectionReset()
    End Sub

    Private Sub AttachGroup(ByVal item As Stagehand)
        Dim group As MotorGroup = TryCast(item, MotorGroup)
        If group IsNot Nothing Then
            AddHandler group.Motors.CollectionChanged, AddressOf HandleGroupMotorsChanged
        End If
    End Sub

    Private Sub DetachGroup(ByVal item As Stagehand)
        Dim group As MotorGroup = TryCast(item, MotorGroup)
        If group IsNot Nothing Then
            RemoveHandler group.Motors.CollectionChanged, AddressOf HandleGroupMotorsChanged
        End If
    End Sub

    ''' <summary>
    ''' Only Add and Remove are passed on; they are raised after the group's list has changed.
    ''' </summary>
    Private Sub HandleGroupMotorsChanged(ByVal sender As Object, ByVal e As NotifyCollectionChangedEventArgs)
        If e.Action = NotifyCollectionChangedAction.Add Then
            For Each mtr As Motor In e.NewItems
                RaiseEvent MotorAddedToGroup(mtr)
            Next
        End If
        If e.Action = NotifyCollectionChangedAction.Remove Then
            For Each mtr As Motor In e.OldItems
                RaiseEvent MotorRemovedFromGroup(mtr)
            Next
        End If
    End Sub

#End Region

#Region " Lookups "

    ''' <summary>
    ''' Every stagehand in the show with the motors of its groups, groups first.
    ''' </summary>
    Private Function AllStagehandsDeep() As IEnumerable(Of Stagehand)
        Dim children As IEnumerable(Of Stagehand) = Me.OfType(Of MotorGroup).SelectMany(Function(g) g.Motors)
        Return Me.ToList().Concat(children)
    End Function

    ''' <summary>
    ''' The stagehand with this ID, also among the motors of groups; Nothing if there is none.
    ''' </summary>
    Public Function GetById(ByVal id As Guid) As Stagehand
        Return AllStagehandsDeep().FirstOrDefault(Function(s) s.ID.Equals(id))
    End Function

    ''' <summary>
    ''' The stagehand that holds this spike, also among the motors of groups; Nothing if none.
    ''' </summary>
    Public Function GetBySpike(ByVal spike As Spikes.Spike) As Stagehand
        Return AllStagehandsDeep().FirstOrDefault(Function(s) s.Spikes.Contains(spike))
    End Function

    ''' <summary>
    ''' The group in this collection whose motors hold the motor; Nothing for a motor in no group.
    ''' </summary>
    Public Function GetGroupMotorFromChildMotor(ByVal motor As Motor) As MotorGroup Implements IMotorGroupProvider.GetGroupMotorFromChildMotor
        Return Me.OfType(Of MotorGroup).FirstOrDefault(Function(g) g.Motors.Contains(motor))
    End Function

    ''' <summary>
    ''' The first motor with this exact name, whether on its own or in a group; groups themselves
    ''' are not matched. Nothing if there is none.
    ''' </summary>
    Public Function DeeplyFindMotorByName(ByVal name As String) As Motor
        Return AllStagehandsDeep().OfType(Of Motor).FirstOrDefault(Function(m) Not TypeOf m Is MotorGroup AndAlso m.Name = name)
    End Function

    Public ReadOnly Property FirstMotor As Motor
        Get
            Return Me.OfType(Of Motor).FirstOrDefault()
        End Get
    End Property

    Public ReadOnly Property FirstFx As Fx
        Get
            Return Me.OfType(Of Fx).FirstOrDefault()
        End Get
    End Property

#End Region

#Region " Adding new stagehands "

    ''' <summary>
    ''' Adds the stagehand in the show's current simulation mode and returns it.
    ''' </summary>
    Private Function AddNew(Of T As Stagehand)(ByVal newStagehand As T) As T
        newStagehand.IsSimulating = Show.Instance.CueSelectionManager.IsSimulating
        Add(newStagehand)
        Return newStagehand
    End Function

    ''' <summary>
    ''' Adds a copy of the stagehand. Without copyIpAddress the copy is renamed and keeps its own
    ''' address.
    ''' </summary>
    Private Function AddCopy(Of T As {Stagehand, New})(ByVal stagehandToCopy As T, ByVal copyIpAddress As Boolean) As T
        Dim copy As New T()
        copy.CopyFrom(stagehandToCopy, copyIpAddress)
        Return AddNew(copy)
    End Function

    Public Function AddNewMotor() As Motor
        Return AddNew(New Motor())
    End Function

    Public Function AddNewMotor(ByVal motorToCopy As Motor, Optional ByVal copyIpAddress As Boolean = False) As Motor
        Return AddCopy(motorToCopy, copyIpAddress)
    End Function

    Public Function AddNewMotorGroup(ByVal isLocked As Boolean) As MotorGroup
        Return AddNew(New MotorGroup(Guid.NewGuid(), isLocked))
    End Function

    ''' <summary>
    ''' Adds a copy of the group, with copies of its motors.
    ''' </summary>
    Public Function AddNewMotorGroup(ByVal groupToCopy As MotorGroup, Optional ByVal copyIpAddress As Boolean = False) As MotorGroup
        Dim newGroup As New MotorGroup(Guid.NewGuid(), groupToCopy.IsLocked)
        newGroup.CopyFrom(groupToCopy, copyIpAddress)
        Return AddNew(newGroup)
    End Function

    Public Function AddNewFx() As Fx
        Return AddNew(New Fx())
    End Function

    Public Function AddNewFx(ByVal fxToCopy As Fx, Optional ByVal copyIpAddress As Boolean = False) As Fx
        Return AddCopy(fxToCopy, copyIpAddress)
    End Function

    Public Function AddNewModbusEffect() As ModbusEffect
        Return AddNew(New ModbusEffect())
    End Function

    Public Function AddNewModbusEffect(ByVal effectToCopy As ModbusEffect, Optional ByVal copyIpAddress As Boolean = False) As ModbusEffect
        Return AddCopy(effectToCopy, copyIpAddress)
    End Function

    Public Function AddNewMessenger() As Messenger
        Return AddNew(New Messenger())
    End Function

    Public Function AddNewMessenger(ByVal messengerToCopy As Messenger, Optional ByVal copyIpAddress As Boolean = False) As Messenger
        Return AddCopy(messengerToCopy, copyIpAddress)
    End Function

    Public Function AddNewOSCStagehand() As OSCStagehand
        Return AddNew(New OSCStagehand())
    End Function

    Public Function AddNewOSCStagehand(ByVal oscToCopy As OSCStagehand, Optional ByVal copyIpAddress As Boolean = False) As OSCStagehand
        Return AddCopy(oscToCopy, copyIpAddress)
    End Function

#End Region

End Class
