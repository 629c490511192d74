' Gives focus to the sqStpEditorSpeed field on load and styles a templated toggle checkbox once it
' loads. Its "slider" border is shifted 50 units right with the time color when checked, or left
' at 0 with the speed color otherwise.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports ZENLETIX.Logging
Imports SpikemarkCore

Public Class SequenceStepEditorControl

    Private Sub Window_Loaded(sender As Object, e As RoutedEventArgs)
        sqStpEditorSpeed.Focus()
    End Sub

    Private Sub DisplayUnitsCB_Loaded(sender As Object, e As RoutedEventArgs)
        Dim checkbox As CheckBox = TryCast(sender, CheckBox)
        If checkbox Is Nothing Then Return

        Dim myBorder As Border = TryCast(checkbox.Template.FindName("slider", checkbox), Border)
        If myBorder Is Nothing Then Return

        ' An indeterminate IsChecked of Nothing counts as unchecked, so it gets the left position
        ' and the speed color.
        Dim direction As Boolean = checkbox.IsChecked.GetValueOrDefault()

        ' move to the right: translation of 50, move to the left: translate of 0 
        Dim translate As Integer = If(direction, 50, 0)
        ' FindResource throws if either key cannot be found, and the resource must be a Color, not
        ' a brush, for the CType to succeed.
        Dim backgroundcolor As Color = If(direction,
            CType(Me.FindResource("TimeUnitsBackgroundColor"), Color),
            CType(Me.FindResource("SpeedUnitsBackgroundColor"), Color))

        ' The scale, skew and rotate children are identity transforms, so the group amounts to a
        ' horizontal shift of 50 or 0. It replaces any RenderTransform the template set.
        Dim group As TransformGroup = New TransformGroup()
        group.Children.Add(New ScaleTransform())
        group.Children.Add(New SkewTransform())
        group.Children.Add(New RotateTransform())
        group.Children.Add(New TranslateTransform() With {.X = translate})    ' move the border
        myBorder.RenderTransform = group

        myBorder.Background = New SolidColorBrush(backgroundcolor)      ' change the border color
    End Sub

End Class
