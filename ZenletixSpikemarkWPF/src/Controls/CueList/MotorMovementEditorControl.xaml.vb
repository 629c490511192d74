' Code-behind for a motor-movement editor. It widens the DataGrid column headed "Type" to 150
' while one of its cells is edited and sets it back to 40 when editing ends. It hands spike
' selection changes to the view model's command and focuses the position editor on load. It also
' sets the units check box's slider position and colour from the box's checked state.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports System.Windows.Media.Animation

Namespace Controls.CueList
Partial Public Class MotorMovementEditorControl


    Private Sub HandleDoneEditingCell(ByVal sender As Object, ByVal e As DataGridCellEditEndingEventArgs)
        Dim headerVal As String = TryCast(e.Column.Header, String)
        If headerVal Is Nothing Then Return
        ' The column is matched only by its header text, so renaming the header stops the width
        ' change.
        If headerVal = "Type" Then
            'attempt to avoid the combobox resize flash when combobox selection changes
            e.Column.Width = 40
        End If

    End Sub

    Private Sub HandlePreppingCellForEdit(ByVal sender As Object, ByVal e As DataGridPreparingCellForEditEventArgs)
        Dim headerVal As String = TryCast(e.Column.Header, String)
        If headerVal Is Nothing Then Return
        If headerVal = "Type" Then
            'attempt to avoid the combobox resize flash when combobox selection changes
            e.Column.Width = 150
        End If

    End Sub

    ''' <summary>
    ''' A spike picked in the list becomes the movement's target; the editor's command takes the
    ''' event's arguments.
    ''' </summary>
    Private Sub HandleSpikeSelectionChanged(ByVal sender As Object, ByVal e As SelectionChangedEventArgs)
        ' DataContext must be a MotorMovementEditorVM, or the cast throws.
        DirectCast(DataContext, ViewModels.Movements.MotorMovementEditorVM).SpikeSelectionChangedCmd.Execute(e)
    End Sub

    Private Sub Window_Loaded(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        motorMovePositionEditor.Focus()
    End Sub

    Private Sub DisplayUnitsCB_Loaded(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        Dim displayUnitsCB As CheckBox = TryCast(sender, CheckBox)
        If displayUnitsCB Is Nothing Then Return
        ' The slider is looked up by name inside the check box's template, so a template without
        ' an element named "slider" leaves the box unchanged.
        Dim slider As Border = TryCast(displayUnitsCB.Template.FindName("slider", displayUnitsCB), Border)
        If slider Is Nothing Then Return
        Dim checked As Boolean = displayUnitsCB.IsChecked.GetValueOrDefault
        ' Checked moves the slider 50 to the right and uses the time-units colour; unchecked
        ' leaves it at 0 with the speed-units colour.
        Dim sliderOffset As Integer = If(checked, 50, 0)

        Dim newColor As Color = If(Not checked,
                DirectCast(FindResource("SpeedUnitsBackgroundColor"), Color),
                DirectCast(FindResource("TimeUnitsBackgroundColor"), Color))
        Dim group As TransformGroup = New TransformGroup()
        group.Children.Add(New ScaleTransform())
        group.Children.Add(New SkewTransform())
        group.Children.Add(New RotateTransform())
        ' The scale, skew and rotate parts are left at their identity defaults; only the
        ' translation moves the slider.
        group.Children.Add(New TranslateTransform(sliderOffset, 0))
        slider.RenderTransform = group
        slider.Background = New SolidColorBrush(newColor)
    End Sub
End Class
End Namespace
