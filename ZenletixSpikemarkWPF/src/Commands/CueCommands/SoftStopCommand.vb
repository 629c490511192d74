' Soft-stops every stagehand in the supplied list and then the playback manager, as a command that
' is always enabled. The list and the manager are stored as given by the constructor, so later
' changes to the list are seen on the next run.
Option Explicit On 
Option Strict On
Option Compare Binary
Imports System
Imports System.Collections.Generic
Imports System.Collections.Immutable
Imports System.ComponentModel
Imports System.Linq
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports ZENLETIX.DataStructures
Imports ZENLETIX.Logging
Imports Zenletix.SpikemarkCore


Namespace Commands.CueCommands

    Public Class SoftStopCommand
        Implements ICommand

        Private ReadOnly _stagehandSource As IList(Of Stagehand)
        Private ReadOnly _playbackManager As IPlaybackManager

        Public Sub New(ByVal stagehandSource As IList(Of Stagehand), ByVal playbackManager As IPlaybackManager)
            MyBase.New()

            _stagehandSource = stagehandSource
            _playbackManager = playbackManager
        End Sub

        Public Function CanExecute(ByVal parameter As Object) As Boolean Implements ICommand.CanExecute
            Return True
        End Function

        Public Sub Execute(ByVal parameter As Object) Implements ICommand.Execute
            ActivityLog.LogInfo(Me, "Executed")
            ' ToList takes a snapshot, so the loop walks a copy rather than the shared list while
            ' each stagehand stops.
            Dim ssList As List(Of Stagehand) = _stagehandSource.ToList()
            ssList.ForEach(Sub(s As Stagehand) s.SoftStop())
            ' Playback is soft-stopped only after all stagehands.
            _playbackManager.SoftStop()
        End Sub

        Public Overrides Function ToString() As String
            Return "Soft Stop Command"
        End Function

        Public Event CanExecuteChanged As EventHandler Implements ICommand.CanExecuteChanged
    End Class

End Namespace
