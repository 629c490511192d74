' Builds the action toolbox: each of its three tool widgets gets a new tool view model as its
' DataContext and an icon brush from application resources.
Imports System.Windows
Imports Zenletix.SpikemarkWPF.ViewModels
Imports Zenletix.SpikemarkWPF.ViewModels.SpikemarkActions
Imports Zenletix.SpikemarkWPF.ViewModels.SpikemarkActions.Tools

Namespace Controls.LinkToolbox

    Public Class ActionControlToolbox

        Public Sub New()

            InitializeComponent()

            '' We hydrate each Tool object and it's associated widget
            Me.ctlMotorUpdateAction.DataContext = New MotorUpdateActionToolVM()
            ' FindResource throws when a key is missing, so these brush keys must be loaded before
            ' this constructor runs.
            Me.ctlMotorUpdateAction.ToolIconRec.Fill = Application.Current.FindResource("MotorActionIconBrush")

            'MotorMethodAction
            Me.ctlMotorMethodAction.DataContext = New MotorMethodActionToolVM()
            Me.ctlMotorMethodAction.ToolIconRec.Fill = Application.Current.FindResource("MotorMethodActionIconBrush")

            'Playback
            Me.ctlPlaybackAction.DataContext = New PlaybackUpdateToolVM()
            Me.ctlPlaybackAction.ToolIconRec.Fill = Application.Current.FindResource("PlaybackActionIconBrush")

        End Sub

    End Class


End Namespace
