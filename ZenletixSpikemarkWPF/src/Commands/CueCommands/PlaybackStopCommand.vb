' Forwards a Stop press to the playback control view model given at construction. It derives from
' BaseCommand instead of SecuredCommand, so no permission attribute or authorization handling
' wraps it and it is always executable.
Option Explicit On
Option Strict On

Imports Zenletix.SpikemarkWPF.ViewModels

Namespace Commands.CueCommands
    Public Class PlaybackStopCommand
        Inherits BaseCommand


#Region "Constructors"

        Public Sub New(ByVal playbackControlVM As PlaybackControlVM)
            MyBase.New()
            _playbackControlVM = playbackControlVM
        End Sub

#End Region


        Private ReadOnly _playbackControlVM As PlaybackControlVM


#Region "Base Method"

        Public Overrides Sub Execute(param As Object)
            _playbackControlVM.StopButtonClicked()
        End Sub

        Public Overrides Function CanExecute(parameter As Object) As Boolean
            Return True
        End Function

#End Region

    End Class
End Namespace
