' Lets the user pick one motor from a cue: the constructor gathers every motor that drives one of
' the cue's movements into the list. Clicking OK stores the highlighted entry, which the caller
' reads through SelectedMotor once the dialog closes.
Imports System.Windows

Public Class MotorLinkSelectionDialog
    Private _motors As New List(Of SpikemarkCore.Motor)
    Private _motor As SpikemarkCore.Motor
    Public Sub New(ByVal parentOldCue As SpikemarkCore.Persistence.V2.Models.OldCue)

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        For Each movement As SpikemarkCore.Persistence.V2.Models.OldMovement In parentOldCue.Children
            ' Movements driven by other stagehand types are skipped, so a cue without motors shows
            ' an empty list.
            If TypeOf movement.Stagehand Is SpikemarkCore.Motor Then
                _motors.Add(movement.Stagehand)
            End If

        Next
        Me.lstMotors.ItemsSource = _motors
        _motor = Nothing

    End Sub
    ''' <summary>
    ''' Nothing unless OK was clicked, and also Nothing when OK is clicked with no row highlighted.
    ''' </summary>
    Public ReadOnly Property SelectedMotor As SpikemarkCore.Motor
        Get
            Return _motor
        End Get
    End Property
    Private Sub btnOk_Click(sender As Object, e As RoutedEventArgs) Handles btnOk.Click
        _motor = Me.lstMotors.SelectedItem
        DialogResult = True
        Close()
    End Sub

End Class
