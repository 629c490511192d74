' Loads a sequence step into playback from the step the user picked, and allows this only while
' the step's sequence is not running. The parameter is expected to be a SequenceStepVM. Both the
' check and the execute path look up executors on its BackingSequenceStep: a Sequence for the
' check and a PlaybackGoTrigger for the load.
Option Explicit On
Option Strict On
Option Compare Binary
Imports System

Imports Zenletix.SpikemarkWPF.Tools
Imports Zenletix.SpikemarkCore
Imports Zenletix.SpikemarkCore.Triggers
Imports Zenletix.SpikemarkCore.Auth.Aspects
Imports Zenletix.SpikemarkWPF.ViewModels


Namespace Commands.CueCommands

    Public Class LoadFromHereCommand
        Inherits SecuredCommand

        ''' <summary>
        ''' Handed to QuickCueManager as the manager that receives the loaded step.
        ''' </summary>
        Dim _playbackManager As PlaybackManager
        Dim _Name As String = "Load Sequence From Here"

        Public Sub New(ByVal pbManager As PlaybackManager)
            MyBase.New()

            _playbackManager = pbManager
        End Sub

        Protected Overrides ReadOnly Property Name As String
            Get
                Return _Name
            End Get
        End Property

        Protected Overrides Function SecureCanExecute(ByVal param As Object) As Boolean
            Return _CanExecute(param)
        End Function

        <AuthorizationAspect(PermissionName:="RunCue")>
        Protected Overrides Sub SecureExecute(ByVal param As Object)

            Dim taggedStepVM As SequenceStepVM = TryCast(param, SequenceStepVM)

            If (taggedStepVM IsNot Nothing) Then
                ' Execute does nothing when the step has no PlaybackGoTrigger executor, whatever
                ' the can-execute check returned.
                Dim pbGoTrigger As PlaybackGoTrigger = taggedStepVM.BackingSequenceStep.GetExecutorOfType(Of PlaybackGoTrigger)(taggedStepVM.BackingSequenceStep)
                If (pbGoTrigger IsNot Nothing) Then
                    ' Built with two Nothing arguments only to call LoadStepToPlayback, and not
                    ' kept after this call.
                    Dim quickCueMgr As New QuickCueManager(Nothing, Nothing)
                    quickCueMgr.LoadStepToPlayback(pbGoTrigger.Playback, _playbackManager, taggedStepVM.BackingSequenceStep)
                End If
            End If

        End Sub

        Private Function _CanExecute(
            ByVal param As Object
        ) As Boolean

            Dim taggedStepVM As SequenceStepVM = TryCast(param, SequenceStepVM)

            If (taggedStepVM Is Nothing) Then
                Return False
            End If
            Dim stepSequence As Sequence = taggedStepVM.BackingSequenceStep.GetExecutorOfType(Of Sequence)(taggedStepVM.BackingSequenceStep)

            If (stepSequence Is Nothing) Then
                Return False
            End If

            ' True only when the sequence is not running: if IsRunning is True, False = True gives
            ' False.
            Return False = stepSequence.State.IsRunning
        End Function

    End Class

End Namespace
