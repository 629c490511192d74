Namespace Controls
    ''' <summary>
    ''' Cue buttons of the cue control pop-out. CueControlWindow gives it the show as DataContext,
    ''' for the current cue, and the cue commands its buttons run.
    ''' </summary>
    Partial Public Class CueControllerControl

        Public Sub New(cueCommands As Commands.CueCommands.CueCommands)
            InitializeComponent()

            btnPrevCue.Command = cueCommands.PrevCueCmd
            btnNextCue.Command = cueCommands.NextCueCmd
            btnRunCue.Command = cueCommands.RunCueCmd
            btnSoftStop.Command = cueCommands.SoftStopCmd
        End Sub

    End Class
End Namespace
