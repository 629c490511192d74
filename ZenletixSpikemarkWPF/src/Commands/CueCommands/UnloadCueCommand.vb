' Unloads one cue fixed at construction and ties the command's enabled state to that cue's loaded
' state. The constructor subscribes to the cue's PropertyChanged, and the handler raises
' CanExecuteChanged when State changes. The check reads State.IsLoaded, so the command is enabled
' only while the cue is loaded.
Option Explicit On
Option Compare Binary
Option Strict On
Imports System
Imports System.ComponentModel

Imports Zenletix.SpikemarkWPF.Tools
Imports Zenletix.SpikemarkCore
Imports Zenletix.SpikemarkCore.Auth.Aspects
Imports Zenletix.SpikemarkCore.Effects
Imports Zenletix.SpikemarkWPF.ViewModels.Stagehands

Namespace Commands.CueCommands

    ''' <summary>
    ''' Sets the state of a cue to be unloaded. The cue should exist.
    ''' </summary>
    Public Class UnloadCueCommand
        Inherits SecuredCommand

        Dim _cue As Cue
        Dim _Name As String = "Unload Cue"
        Public Sub New(ByVal cue As Cue)
            MyBase.New()

            _cue = cue
            ' A Nothing cue gets no handler; the command then stays disabled, and Execute returns
            ' without effect.
            If (_cue IsNot Nothing) Then
                AddHandler _cue.PropertyChanged, AddressOf OnCueStateChanged
            End If
        End Sub

        Protected Overrides ReadOnly Property Name As String
            Get
                Return _Name
            End Get

        End Property

        Protected Overrides Function SecureCanExecute(ByVal parameter As Object) As Boolean
            Return _CanExecute(parameter)

        End Function

        <AuthorizationAspect(PermissionName:="RunCue")>
        Protected Overrides Sub SecureExecute(ByVal parameter As Object)

            If (_cue Is Nothing) Then
                Return
            End If

            _cue.Unload()

        End Sub

        Private Sub OnCueStateChanged(sender As Object, e As PropertyChangedEventArgs)
            ' Only State is matched because it is the only property the check reads; under Option
            ' Compare Binary the match is case-sensitive.
            Select Case e.PropertyName
                Case "State"
                    RaiseCanExecuteChanged(Nothing, Nothing)
            End Select
        End Sub


        Private Function _CanExecute(
           ByVal parameter As Object
        ) As Boolean

            If (_cue Is Nothing) Then
                Return False
            End If

            Return _cue.State.IsLoaded
        End Function

    End Class
End Namespace
