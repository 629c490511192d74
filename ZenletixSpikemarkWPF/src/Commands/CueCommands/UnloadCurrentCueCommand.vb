' Unloads whichever cue the playback manager currently has, rather than a cue fixed at
' construction, and ignores its parameter.
Option Explicit On
Option Compare Binary
Option Strict On
Imports System

Imports Zenletix.SpikemarkCore
Imports Zenletix.SpikemarkCore.Auth.Aspects

Namespace Commands.CueCommands

    ''' <summary>
    ''' Calls unload on the currently selected cue.
    ''' </summary>
    Public Class UnloadCurrentCueCommand
        Inherits BaseCueCommand

        Dim _Name As String = "Unload Current Cue"
        Public Sub New(ByVal playbackManager As IPlaybackManager)
            ' The manager goes to BaseCueCommand, which supplies the _playbackManager field used
            ' in SecureExecute and the can-execute behaviour, since neither is declared here.
            MyBase.New(playbackManager)

        End Sub

        Protected Overrides ReadOnly Property Name As String
            Get
                Return _Name
            End Get
        End Property

        <AuthorizationAspect(PermissionName:="RunCue")>
        Protected Overrides Sub SecureExecute(ByVal param As Object)
            _playbackManager.UnloadCue()

        End Sub

    End Class
End Namespace
