' Code-behind for the cue link editor, whose buttons delete, cancel or apply a link by calling the
' shared CuesControlViewModel, which is also its DataContext.
Imports System.Windows
Imports System.Windows.Controls
Namespace Controls.CueList
Partial Public Class CueLinkEditor
    Public Property ViewModel As ViewModels.CuesControlViewModel
    Public Sub New(vm As ViewModels.CuesControlViewModel)
        InitializeComponent()
        Me.ViewModel = vm
        DataContext = Me.ViewModel
    End Sub

    Private Sub DeleteLink_Click(sender As Object, e As RoutedEventArgs)
        '#badcode
        ViewModel.DeleteCueLink()
    End Sub

    Private Sub CancelLinkEdit_Click(sender As Object, e As RoutedEventArgs)
        '#badcode
        ViewModel.UnselectLink()
    End Sub

    Private Sub UpdateLink_Click(sender As Object, e As RoutedEventArgs)
        ViewModel.UpdateCueLink()
    End Sub

    Private Sub HandleLinkTextBoxKeyDown_Event(sender As Object, e As Input.KeyEventArgs)
        '#badcode
        If e.Key = Input.Key.Enter Then
            Dim txt = TryCast(sender, TextBox)
            If txt IsNot Nothing Then
                ' A TextBox's Text binding normally updates only when focus leaves, so the typed
                ' value is pushed into the source first. Without this, UpdateCueLink would see the
                ' old value.
                txt.GetBindingExpression(TextBox.TextProperty).UpdateSource()
                ViewModel.UpdateCueLink()
            End If
        End If
    End Sub

End Class
End Namespace
