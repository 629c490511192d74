' Specializes the motor movement view model for a LockedGroupMovement whose stagehand view model
' is a MotorGroupVM. It reuses everything from MotorMovementVM and changes only the typed paste
' command and the live previous position, which here comes from the group's averaged position
' instead of a single motor's current position.
Imports Zenletix.SpikemarkCore
Imports Zenletix.SpikemarkCore.Movements
Imports Zenletix.SpikemarkWPF.ViewModels.Stagehands
Imports System.Windows.Input

Namespace ViewModels.Movements

    Public Class LockedGroupMovementVM
        Inherits MotorMovementVM

        Public Sub New(movement As LockedGroupMovement, stagehandSource As IList(Of StagehandVM), pbManager As Zenletix.SpikemarkCore.IPlaybackManager, Optional isReadOnly As Boolean = False)
            MyBase.New(movement, stagehandSource, pbManager, isReadOnly)
            ' Replaces the paste command the base constructor assigned, so pasting is typed to
            ' LockedGroupMovementVM instead of MotorMovementVM.
            PasteCmd = New Commands.CueCommands.PasteSameGoableCommand(Of LockedGroupMovementVM)(Me)
        End Sub

        Public Overrides Property PasteCmd As ICommand

        Public ReadOnly Property BackingLockedGroupMovement As LockedGroupMovement
            Get
                ' The constructor accepts only a LockedGroupMovement, so this cast yields the same
                ' object that was passed in.
                Return TryCast(BackingMotorMovement, LockedGroupMovement)
            End Get
        End Property

        Public ReadOnly Property GroupVM As MotorGroupVM
            Get
                ' StagehandVM is narrowed to MotorGroupVM implicitly; a stagehand view model of
                ' another type makes this throw InvalidCastException.
                Return StagehandVM
            End Get
        End Property

        Public Overrides ReadOnly Property PreviousPosition As String
            Get
                If ShowMotorPositionAsPreviousPosition Then
                    Return GroupVM.AvgPositionOnly
                Else
                    Return GetPositionLabelFromSpike(BackingMotorMovement.GetPreviousPositionAsSpike)
                End If
            End Get
        End Property




    End Class

End Namespace
