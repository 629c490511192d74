' Builds, for the chosen cue, a map from each stagehand to the movement it should be restored to,
' then opens a restore window on that map. A subclass supplies the starting map, and SecureExecute
' walks back through earlier cues using PreviousCue. It adds final movements only for stagehands
' not yet in the map, so nearer cues take priority. The command can run only when a cue is set and
' that cue is not running.
Option Explicit On
Option Strict On

Imports System.Collections.Generic
Imports System.Windows

Imports Zenletix.SpikemarkCore
Imports Zenletix.SpikemarkCore.Movements
Imports Zenletix.Logging
Imports Zenletix.SpikemarkCore.Auth
Imports Zenletix.SpikemarkCore.Auth.Aspects
Imports Zenletix.SpikemarkWPF.ViewModels
Imports Zenletix.SpikemarkWPF.ViewModels.Stagehands
Imports System.Linq

Namespace Commands.CueCommands
    Public MustInherit Class BaseRestoreCommand
        Inherits SecuredCommand

        Protected _cue As Cue
        Protected _stagehandSource As IList(Of StagehandVM)
        Protected _pbManager As IPlaybackManager

#Region "Abstract Methods"

        ''' <summary>
        ''' SecureExecute adds to the returned dictionary, so it must be a mutable instance; entries
        ''' put here are never replaced by movements from earlier cues.
        ''' </summary>
        Protected MustOverride Function BuildLastMovementDictionary() As Dictionary(Of Stagehand, Movements.Movement)

#End Region

#Region "Protected Methods"

        Public Sub New(cue As Cue, stagehandSource As IList(Of StagehandVM), pbManager As IPlaybackManager)
            _cue = cue
            _stagehandSource = stagehandSource
            _pbManager = pbManager

        End Sub


        ''' <summary>
        ''' Checks whether the command is executable within the current context.
        ''' </summary>
        ''' <param name="parameter">Data used by the command.</param>
        ''' <returns>True if this command can be executed; otherwise, false.</returns>
        ''' <remarks></remarks>
        Protected Overrides Function SecureCanExecute(parameter As Object) As Boolean

            If _cue Is Nothing Then Return False
            If _cue.State.IsRunning Then Return False

            Return True

        End Function

        ''' <summary>
        ''' Executes the MVC 
        ''' </summary>
        ''' <param name="param">Data used by the command.</param>
        ''' <remarks></remarks>
        <AuthorizationAspect(PermissionName:="RunCue")>
        Protected Overrides Sub SecureExecute(param As Object)

            ActivityLog.LogInfo(Name, "Executing")

            Dim lastMovements As Dictionary(Of Stagehand, Movement) = BuildLastMovementDictionary()
            Dim totalStages As Integer = Show.Instance.Stagehands.Count
            Dim previousCue As Cue = _cue.PreviousCue
            ' A cue whose PreviousCue is itself has no earlier cue, so it is treated as the end of
            ' the chain rather than re-reading the same cue.
            If previousCue Is _cue Then previousCue = Nothing

            Do While previousCue IsNot Nothing

                For Each pair As KeyValuePair(Of Stagehand, Movement) In previousCue.GetFinalMovements
                    ' Only the first movement found for a stagehand is kept; e.g. if cues 3 and 1
                    ' both move stagehand A while restoring cue 4, cue 3's movement stays.
                    If Not lastMovements.ContainsKey(pair.Key) Then lastMovements.Add(pair.Key, pair.Value)
                Next

                ' The self-reference check stops the walk at the first cue instead of looping on
                ' it forever.
                If previousCue Is previousCue.PreviousCue Then
                    previousCue = Nothing
                Else
                    previousCue = previousCue.PreviousCue
                End If

                ' The walk ends early once the map holds as many entries as the show has
                ' stagehands.
                If lastMovements.Count = totalStages Then Exit Do

            Loop

            ' The window is shown modelessly and owned by the main window, so execution returns
            ' without waiting for the user.
            Dim vm As New RestoreCueControlVM(lastMovements, _stagehandSource, _pbManager)
            Dim win As New RestoreCueWindow(vm) With {
                .Owner = Application.Current.MainWindow
                }
            win.Show()

        End Sub

#End Region

    End Class
End Namespace
