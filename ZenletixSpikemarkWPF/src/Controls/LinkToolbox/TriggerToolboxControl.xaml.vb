Imports System.Windows
Imports System.Windows.Media
Imports Zenletix.SpikemarkWPF.ViewModels.Triggers.TriggerTools
Namespace Controls.LinkToolbox
    ''' <summary>
    ''' Interaction logic for TriggerToolboxControl.xaml
    ''' </summary>
    Partial Public Class TriggerToolboxControl
        ''' <summary>
        ''' InitializeComponent must come first so the ctl fields are created. Each trigger control
        ''' gets its own new tool view model.
        ''' </summary>
        Public Sub New()
            ' This call is required by the InitializeComponent method.
            InitializeComponent()

            ' Add any initialization after the InitializeComponent() call.

            '' We hydrate each Tool object and it's associated widget

            Me.ctlDelayTrigger.DataContext = New DelayTriggerToolVM()
            ' FindResource throws if the key is missing. DirectCast throws InvalidCastException if
            ' the resource is not a Brush.
            Me.ctlDelayTrigger.ToolIconRec.Fill = DirectCast(Application.Current.FindResource("DelayTriggerIconBrush"), Brush)
            Me.ctlCompletionTrigger.DataContext = New CompletionTriggerToolVM()
            Me.ctlCompletionTrigger.ToolIconRec.Fill = DirectCast(Application.Current.FindResource("CompletionTriggerIconBrush"), Brush)

            Me.ctlPositionTrigger.DataContext = New PositionTriggerToolVM()
            Me.ctlPositionTrigger.ToolIconRec.Fill = DirectCast(Application.Current.FindResource("PositionTriggerIconBrush"), Brush)

            Me.ctlFxTrigger.DataContext = New FxTriggerToolVM()
            Me.ctlFxTrigger.ToolIconRec.Fill = DirectCast(Application.Current.FindResource("FxTriggerIconBrush"), Brush)
        End Sub
    End Class

End Namespace
