' Abstract command that switches the alarms of every load cell reachable from the current
' stagehand selection, with subclasses supplying the on/off value through ToggleAlarmsValue. Load
' cells are collected from selected motors directly and from each child motor of selected motor
' groups. The command re-evaluates availability whenever the selection collection changes, via the
' handler attached in the constructor.
Imports Zenletix.SpikemarkCore
Imports Zenletix.SpikemarkCore.Auth.Aspects
Imports Zenletix.SpikemarkWPF.ViewModels
Imports Zenletix.SpikemarkWPF.ViewModels.Stagehands
Imports System.Collections.Specialized
Imports ZENLETIX.Logging

Namespace Commands.StagehandCommands
    Public MustInherit Class BaseLoadCellAlarmsCommand
        Inherits SecuredCommand

        ''' <summary>
        ''' Shared with subclasses; the same manager feeds both the availability check and the
        ''' toggle loop.
        ''' </summary>
        Protected ReadOnly _selectionManager As IStagehandSelectionManager

        Public Sub New(ByVal selectionManager As IStagehandSelectionManager)
            Me._selectionManager = selectionManager
            ' The subscription lasts for the command's lifetime, so every add or remove in the
            ' selection raises CanExecuteChanged.
            AddHandler Me._selectionManager.SelectedStagehands.CollectionChanged, New NotifyCollectionChangedEventHandler(AddressOf Me.StagehandSelectionChanged)
        End Sub

        Protected Overrides Function SecureCanExecute(ByVal parameter As Object) As Boolean
            Dim hasLoadCells As Boolean
            Dim loadCells As List(Of LoadCell) = (From motor In Me._selectionManager.SelectedStagehands.OfType(Of MotorVM)() Select motor.BackingMotor.LoadCell).ToList()
            ' Each selected group contributes one entry per child motor, so one motor plus a group
            ' of three motors yields four entries.
            Dim groupLoadCells As List(Of LoadCell) = (From grp In Me._selectionManager.SelectedStagehands.OfType(Of MotorGroupVM)() From child In grp.BackingMotorGroup.Motors Select child.LoadCell).ToList()
            loadCells.AddRange(groupLoadCells)
            ' Availability only needs at least one collected entry; an empty selection or one
            ' holding neither motors nor groups gives zero and disables the command.
            If loadCells.Count < 1 Then
                hasLoadCells = False
            Else
                hasLoadCells = True
            End If
            Return hasLoadCells
        End Function

        ''' <summary>
        ''' The aspect attribute names the permission associated with this action.
        ''' </summary>
        <AuthorizationAspect(PermissionName:="Toggle Load Alarms")>
        Protected Overrides Sub SecureExecute(ByVal parameter As Object)
            ActivityLog.LogInfo(Me, "Execute")
            ' The load cells are gathered again at execution time rather than reused, so the
            ' toggle acts on the selection as it stands now.
            Dim loadCells As List(Of LoadCell) = (From motor In Me._selectionManager.SelectedStagehands.OfType(Of MotorVM)() Select motor.BackingMotor.LoadCell).ToList()
            Dim groupLoadCells As List(Of LoadCell) = (From grp In Me._selectionManager.SelectedStagehands.OfType(Of MotorGroupVM)() From child In grp.BackingMotorGroup.Motors Select child.LoadCell).ToList()
            loadCells.AddRange(groupLoadCells)
            For Each Item As LoadCell In loadCells
                ' Every collected load cell gets the same value from the subclass, so a motor
                ' appearing both alone and inside a selected group is toggled twice with that
                ' value.
                Item.ToggleAlarms(Me.ToggleAlarmsValue)
            Next
        End Sub

        Private Sub StagehandSelectionChanged(ByVal sender As Object, ByVal e As NotifyCollectionChangedEventArgs)
            Me.RaiseCanExecuteChanged(Nothing, Nothing)
        End Sub

        ''' <summary>
        ''' Implemented by subclasses to choose whether alarms are switched on or off.
        ''' </summary>
        Protected MustOverride Function ToggleAlarmsValue() As Boolean
    End Class
End Namespace
