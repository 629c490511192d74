' Lets a user edit and operate a show through one window whose data context is the shared
' Show.Instance singleton, so the lists of motors, cues, movements and links show that object's
' state. The handlers read the list selections, open modal dialogs for cue numbers, spike choice,
' links and watched motors, and write the results back into the show. Changes to cues, movements,
' stagehands and links go through the singleton; adding stagehands, cues and links writes straight
' to its collections, while removals and cue loading go through its Safely methods. Save, load and
' save-as each pass a new WindowLayoutManager to the show's persistence calls.
Imports Zenletix.SpikemarkCore

'Interaction logic for ShowEditorTest.xaml
Partial Public Class ShowEditorTest

    Private Sub Window1_Loaded(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles Window1.Loaded
        ' Bindings in the window resolve against the singleton, so every handler below that
        ' changes Show.Instance is reflected in the bound lists.
        Me.DataContext = Show.Instance
    End Sub

    Private Sub btnAddMotor_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnAddMotor.Click
        Dim newMotor As New Motor
        ' Adding to the bound Stagehands collection is what makes the new motor appear in the
        ' motor list.
        Show.Instance.Stagehands.Add(newMotor)
    End Sub

    Private Sub btnAddCue_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnAddCue.Click
        'Create a new cue with a suggested number.  If there are no cues, this will be 1.
        Dim lastID As Double
        ' The suggested number is one past the ID of the last movement. For example, if that ID is
        ' 4 the new cue is proposed as 5, and an empty list gives 1.
        If (Show.Instance.Cues.GetLastMovement() Is Nothing) Then
            lastID = 1
        Else
            lastID = Show.Instance.Cues.GetLastMovement.ID + 1
        End If

        Dim newCue As New Cue(Show.Instance.Cues, lastID)


        ''show dialog, add cue if dialog result is true(not canceled)
        Dim cueNumberDialog As New CueNumberDialog(newCue)
        ' ShowDialog returns a nullable Boolean, and comparing Nothing to True does not pass the
        ' If, so a dialog closed without a result adds no cue.
        Dim dialogResult As Boolean? = cueNumberDialog.ShowDialog()
        If dialogResult = True Then
            ' InsertOrdered is used instead of Add, so the cue keeps its place in the cue ordering
            ' even if the dialog changed its number.
            Show.Instance.Cues.InsertOrdered(newCue)
        End If
    End Sub

    ''' <summary>
    ''' Commits the typed position when the text box is about to lose focus. No movement selected,
    ''' or text that does not parse as a Double, leaves the current position unchanged.
    ''' </summary>
    Private Sub txtCuePosition_PreviewLostKeyboardFocus(ByVal sender As Object, ByVal e As System.Windows.Input.KeyboardFocusChangedEventArgs) Handles txtCuePosition.PreviewLostKeyboardFocus
        If (lstMovements.SelectedItem Is Nothing) Then
            Return
        End If
        Dim newSpike As New Spike
        Dim newValue As Double
        If Not Double.TryParse(txtCuePosition.Text, newValue) Then
            Return
        End If
        newSpike.Value = newValue
        Dim movement As MotorMovement = lstMovements.SelectedItem
        movement.Position = newSpike

        ' Placing the caret at the end with an empty selection leaves the text box showing the
        ' committed value without anything highlighted.
        txtCuePosition.Select(txtCuePosition.Text.Length, 0)
    End Sub

    Private Sub btnSpikeSelection_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnSpikeSelection.Click
        If (lstMovements.SelectedItem Is Nothing) Then
            Return
        End If
        Dim movement As MotorMovement = CType(lstMovements.SelectedItem, MotorMovement)
        ' The dialog is given the movement's own stagehand, so the spikes offered come from the
        ' motor being moved.
        Dim spikeSelection As New SpikeSelectionDialog(movement.Stagehand)
        spikeSelection.ShowDialog()
        If (spikeSelection.DialogResult = True) Then
            Dim selectedSpike As Spike = spikeSelection.SelectedSpike
            Dim selectedMovement As MotorMovement = CType(lstMovements.SelectedItem, MotorMovement)
            selectedMovement.Position = selectedSpike
        End If
    End Sub

    Private Sub btnAddMovement_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnAddMovement.Click
        ' A movement needs both a motor and a cue, so nothing is built unless both lists have a
        ' selection.
        If (lstMotors.SelectedItem Is Nothing) Or (lstCues.SelectedItem Is Nothing) Then
            Return
        End If
        Dim motor As Motor = lstMotors.SelectedItem
        Dim cue As Cue = lstCues.SelectedItem
        Dim movement As New MotorMovement(motor, cue)
    End Sub

    Private Sub btnLoadCue_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnLoadCue.Click
        ' Loading uses the selected cue, while Run below uses the show's CurrentCue.
        Show.Instance.LoadCueSafely(Show.Instance.SelectedCue)
    End Sub

    Private Sub btnRunCue_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnRunCue.Click
        Show.Instance.CurrentCue.Run()
    End Sub

    Private Sub btnSoftStop_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnSoftStop.Click
        ' Soft stop is sent to every stagehand in the show, not only to the selected motor.
        For Each stagehand As Stagehand In Show.Instance.Stagehands
            stagehand.SoftStop()
        Next
    End Sub

    Private Sub btnSave_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnSave.Click
        ' With no file name yet, Save behaves as Save As and asks for a path through the same
        ' handler.
        If Show.Instance.FileName = "" Then
            btnSaveAs_Click(sender, e)
        Else
            Show.Instance.Save(New WindowLayoutManager)
        End If
    End Sub

    Private Sub btnLoad_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnLoad.Click
        Dim openFileDialog As New Microsoft.Win32.OpenFileDialog()
        ' The first filter entry is the show file type, and a second entry allows any file to be
        ' chosen.
        openFileDialog.Filter = "Brararen Files (*.avs)|*.avs|All Files (*.*)|*.*"
        If openFileDialog.ShowDialog() = True Then
            Show.Instance.Load(openFileDialog.FileName, New WindowLayoutManager)
        End If
    End Sub

    Private Sub btnSaveAs_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnSaveAs.Click
        Dim saveFileDialog As New Microsoft.Win32.SaveFileDialog()
        saveFileDialog.Filter = "Brararen Files (*.avs)|*.avs"
        If saveFileDialog.ShowDialog() = True Then
            Show.Instance.SaveAs(saveFileDialog.FileName, New WindowLayoutManager)
        End If
    End Sub

    Private Sub btnRemoveMotor_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnRemoveMotor.Click
        If (lstMotors.SelectedItem Is Nothing) Then
            Return
        End If
        ' Removal goes through the show rather than the collection directly, leaving it to
        ' RemoveStagehandSafely to handle anything that refers to the motor.
        Show.Instance.RemoveStagehandSafely(CType(lstMotors.SelectedItem, Motor))
    End Sub

    Private Sub btnRemoveCue_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnRemoveCue.Click
        If (lstCues.SelectedItem Is Nothing) Then
            Return
        End If
        Show.Instance.RemoveCueSafely(lstCues.SelectedItem)
    End Sub

    Private Sub btnRemoveMovement_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnRemoveMovement.Click
        If (lstMovements.SelectedItem Is Nothing) Then
            Return
        End If
        Show.Instance.RemoveMovementSafely(lstMovements.SelectedItem)
    End Sub


    Private Sub btnAddLink_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnAddLink.Click

        If (lstCues.SelectedItem Is Nothing) Then
            Return
        End If
        ' The link dialog is opened for the selected cue, and the link it produces is kept only
        ' when the dialog reports True.
        Dim linkDialog As New CueLinkDialog(lstCues.SelectedItem)
        linkDialog.ShowDialog()
        If linkDialog.DialogResult = True Then
            Show.Instance.Links.Add(linkDialog.Link)
        End If
    End Sub

    Private Sub btnMotorToWatch_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        ' This handler has no Handles clause and finds its link through the clicked element's
        ' DataContext. If that DataContext is not a MotorPositionCueLink, the cast throws.
        Dim link As CueLinks.MotorPositionCueLink = CType(CType(sender, System.Windows.FrameworkElement).DataContext, CueLinks.MotorPositionCueLink)
        Dim motorSelection As New MotorLinkSelectionDialog(link.ParentCue)
        motorSelection.ShowDialog()
        ' The watched motor is replaced only when the dialog was confirmed and a motor was
        ' actually chosen.
        If motorSelection.DialogResult = True And Not (motorSelection.SelectedMotor Is Nothing) Then
            link.MotorToWatch = motorSelection.SelectedMotor
        End If
    End Sub

    Private Sub btnRemoveLink_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnRemoveLink.Click
        If (lstLinks.SelectedItem Is Nothing) Then
            Return
        End If

        Dim link As CueLinks.BaseCueLink = lstLinks.SelectedItem
        Show.Instance.RemoveLinkSafely(link)
    End Sub
End Class
