''' <summary>
''' Interaction logic for ConfigureSpeedLimitedZone.xaml: the speed-limited-zone values of one
''' motor, as Spikemark and the stagehand hold them.
''' </summary>
Public Class ConfigureSpeedLimitedZone

    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

    End Sub

End Class
