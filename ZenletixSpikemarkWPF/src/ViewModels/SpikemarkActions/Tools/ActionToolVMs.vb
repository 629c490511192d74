' Provides tool entries whose AddToSequenceStep asks the given step's backing model for a new
' action and wraps the result in the matching action view model. Three of the classes always
' create one fixed action kind, while SpikemarkActionToolVM chooses by its ActionName string. The
' view models created here get Nothing for both the stagehand source and the playback manager.
Namespace ViewModels.SpikemarkActions.Tools
    Public Class MotorMethodActionToolVM
        Inherits BaseViewModel
        Implements IAddableToSequenceStep

        Public Sub New()
            MyBase.New(False)
            ActionName = "Motor Method Action"
        End Sub

        Public Property ActionName As String

        Public Function AddToSequenceStep(sequenceStepVM As SequenceStepVM) As IAddableToSequenceStep Implements IAddableToSequenceStep.AddToSequenceStep
            ' The action comes from the backing step's AddNewMotorMethodAction; the returned view
            ' model only wraps it, so nothing here adds it to the step a second time.
            Return New MotorMethodActionVM(sequenceStepVM.BackingSequenceStep.AddNewMotorMethodAction,
                                           Nothing, Nothing)
        End Function

        Public Function DeleteFromCue(cue As CueVM) As Boolean Implements IAddableToSequenceStep.DeleteFromCue

        End Function
    End Class

    Public Class MotorUpdateActionToolVM
        Inherits BaseViewModel
        Implements IAddableToSequenceStep

        Public Sub New()
            MyBase.New(False)
            ActionName = "Motor Property Action"
        End Sub

        Public Property ActionName As String

        Public Function AddToSequenceStep(sequenceStepVM As SequenceStepVM) As IAddableToSequenceStep Implements IAddableToSequenceStep.AddToSequenceStep
            Return New MotorUpdateActionVM(sequenceStepVM.BackingSequenceStep.AddNewMotorAction,
                                           Nothing, Nothing)
        End Function

        Public Function DeleteFromCue(cue As CueVM) As Boolean Implements IAddableToSequenceStep.DeleteFromCue

        End Function
    End Class

    Public Class PlaybackUpdateToolVM
        Inherits BaseViewModel
        Implements IAddableToSequenceStep

        Public Sub New()
            MyBase.New(False)
            ActionName = "Playback Property Action"
        End Sub

        Public Property ActionName As String

        Public Function AddToSequenceStep(sequenceStepVM As SequenceStepVM) As IAddableToSequenceStep Implements IAddableToSequenceStep.AddToSequenceStep
            Return New PlaybackUpdateActionVM(
                sequenceStepVM.BackingSequenceStep.AddNewPlaybackAction,
                        Nothing, Nothing)
        End Function

        Public Function DeleteFromCue(cue As CueVM) As Boolean Implements IAddableToSequenceStep.DeleteFromCue

        End Function
    End Class

    Public Class SpikemarkActionToolVM
        Inherits BaseViewModel
        Implements IAddableToSequenceStep

        Public Sub New()
            MyBase.New(False)
            ActionName = "Spikemark Action"
            Me.ActionName = "Spikemark Action"
            Me.ActionType = Nothing
        End Sub

        Public Sub New(name As String)
            MyBase.New(False)
            ' The placeholder name is overwritten on the next line, so the name argument is what
            ' AddToSequenceStep later compares.
            ActionName = "Spikemark Action"
            Me.ActionName = name
        End Sub

        Public Sub New(name As String, type As Type)
            MyBase.New(False)
            ActionName = "Spikemark Action"
            Me.ActionName = name
            Me.ActionType = type
        End Sub

        Public Property ActionName As String

        Public Property ActionType As Type

        Public Function AddToSequenceStep(sequenceStepVM As SequenceStepVM) As IAddableToSequenceStep Implements IAddableToSequenceStep.AddToSequenceStep
            ' Only the exact name "Motor Action" produces an action; the default constructor's
            ' "Spikemark Action", or a name such as "Motor Property Action", returns Nothing
            ' without touching the step.
            If Me.ActionName = "Motor Action" Then
                Return New MotorUpdateActionVM(sequenceStepVM.BackingSequenceStep.AddNewMotorAction, Nothing, Nothing)
            Else
                Return Nothing
            End If


        End Function

        Public Function DeleteFromCue(cue As CueVM) As Boolean Implements IAddableToSequenceStep.DeleteFromCue

        End Function
    End Class
End Namespace
