' Restores the stagehands touched by one sequence step. The base restore command receives the
' step's head cast to Cue, and this class supplies the stagehand-to-movement map built from the
' step's children.
Imports Zenletix.SpikemarkCore
Imports Zenletix.SpikemarkCore.Movements
Imports Zenletix.SpikemarkWPF.ViewModels.Stagehands

Namespace Commands.CueCommands
Public Class RestoreStepCommand
    Inherits BaseRestoreCommand

    Dim _stp As SequenceStep
    Public Sub New(stp As SequenceStep, stagehandSource As IList(Of StagehandVM), pbManager As IPlaybackManager)
        ' TryCast passes Nothing to the base when the step's head is not a Cue.
        MyBase.New(TryCast(stp.GetHead(), Cue), stagehandSource, pbManager)
        _stp = stp
    End Sub

    Dim _Name As String = "Restore Step Command"
    Protected Overrides ReadOnly Property Name() As String
        Get
            Return _Name
        End Get
    End Property

    Protected Overrides Function BuildLastMovementDictionary() As Dictionary(Of Stagehand, Movement)
        Dim dict As New Dictionary(Of Stagehand, Movement)
        For Each obj As Object In _stp.Children
            Dim mov As Movement = TryCast(obj, Movement)
            If mov IsNot Nothing Then
                ' Dictionary.Add throws if two movements in the step share a stagehand. Children
                ' that are not movements are skipped.
                dict.Add(mov.Stagehand, mov)
            End If
        Next
        Return dict
    End Function
End Class
End Namespace
