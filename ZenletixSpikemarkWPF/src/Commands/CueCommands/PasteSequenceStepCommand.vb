' Pastes a copied sequence step beneath the step this command was built for by adding a trigger
' child to the target step whose executee is a duplicate of the copy. If the copied step already
' has a trigger as its executor, that trigger is duplicated against the target, and its executee
' becomes the new step. Otherwise the step itself is duplicated and wrapped in a new DelayTrigger
' with an independent execution strategy. Trigger children are then stripped from the new step,
' and the containing sequence renumbers its steps.
Imports System
Imports Zenletix.SpikemarkWPF.Commands
Imports Zenletix.SpikemarkCore
Imports Zenletix.SpikemarkCore.Triggers
Imports Zenletix.SpikemarkCore.Auth.Aspects
Imports Zenletix.SpikemarkWPF.ViewModels

Namespace Commands.CueCommands
    Public Class PasteSequenceStepCommand
        Inherits SecuredCommand

        Private ReadOnly _seqStepVM As SequenceStepVM
        Private ReadOnly _seqStep As SequenceStep

        Protected Overrides ReadOnly Property Name As String = "Paste Sequence Step"

        Public Sub New(ByVal seqStepVM As SequenceStepVM)
            MyBase.New()
            _seqStepVM = seqStepVM
            _seqStep = seqStepVM.BackingSequenceStep
        End Sub

        Protected Overrides Function SecureCanExecute(ByVal parameter As Object) As Boolean
            ' Execute acts only when the pasted object is a SequenceStepVM, so any other
            ' BaseGoableVM leaves the steps unchanged.
            Return SpikemarkClipboard.Instance.HasData AndAlso GetType(BaseGoableVM).IsAssignableFrom(SpikemarkClipboard.Instance.DataType)
        End Function

        <AuthorizationAspect(PermissionName:="Goable Editor")>
        Protected Overrides Sub SecureExecute(ByVal param As Object)
            Dim copySeqStepVM As SequenceStepVM = TryCast(SpikemarkClipboard.Instance.Paste(), SequenceStepVM)

            If (copySeqStepVM IsNot Nothing) Then
                Dim copySeqStep As SequenceStep = copySeqStepVM.BackingSequenceStep
                Dim delayTrigger As BaseTrigger
                Dim newSeqStep As SequenceStep
                Dim oldDelayTrigger As BaseTrigger = TryCast(copySeqStep.Executor, BaseTrigger)
                If (oldDelayTrigger Is Nothing) Then
                    newSeqStep = DirectCast(copySeqStep.Duplicate(Nothing), SequenceStep)
                    delayTrigger = New DelayTrigger(_seqStep, newSeqStep, New IndependentExecutionStrategy(newSeqStep))
                Else
                    delayTrigger = DirectCast(oldDelayTrigger.Duplicate(_seqStep), BaseTrigger)
                    newSeqStep = DirectCast(delayTrigger.Executee, SequenceStep)
                End If

                ' ToList takes a snapshot, so removing children during the loop does not break the
                ' enumeration.
                For Each child As IGoable In DirectCast(newSeqStep.Children, IEnumerable(Of IGoable)).ToList()
                    If (TypeOf child Is BaseTrigger) Then
                        newSeqStep.Children.Remove(child)
                    End If
                Next

                ' Set explicitly so that both branches end with the target step as the trigger's
                ' executor.
                delayTrigger.Executor = _seqStep
                _seqStep.Children.Add(delayTrigger)

                Dim containingSeq As Sequence = _seqStep.GetExecutorOfType(Of Sequence)(_seqStep)
                If (containingSeq IsNot Nothing) Then
                    ' Runs only when a containing Sequence is found; otherwise no numbers change.
                    containingSeq.RenumberSteps()
                End If
            End If
        End Sub
    End Class
End Namespace
