' Code-behind for the child cue editor, whose handlers forward clicks and key presses to the
' CuesControlViewModel that also serves as its DataContext. Most handlers wrap the sender in
' FrameworkElementData before passing it on. The DataGrid column headed "Type" widens to 150 while
' a cell is being edited and drops back to 40 when the edit ends.
Imports System.Windows
Imports System.Windows.Controls
Imports Zenletix.SpikemarkWPF.ViewModels
Namespace Controls.CueList
Partial Public Class CueChildEditor
#Region "Variables"
    Public Property ViewModel As CuesControlViewModel
#End Region
#Region "Properties"
#End Region
#Region "Event Handlers"

    Public Sub New(vm As CuesControlViewModel)
        InitializeComponent()
        Me.ViewModel = vm
        ' XAML bindings in this editor resolve against the view model passed in.
        DataContext = Me.ViewModel
    End Sub


#Region "Completion Handlers"
    Private Sub UpdateChildCueEdit_Click(sender As Object, e As RoutedEventArgs)
        ' Wrapping the sender lets the view model read the clicked element through
        ' FrameworkElementData rather than the WPF type itself.
        ViewModel.UpdateChildCue_Click(New Models.FrameworkElementData(sender))
    End Sub

    Private Sub CancelChildCueEdit_Click(sender As Object, e As RoutedEventArgs)
        ViewModel.CancelChildCue_Click(New Models.FrameworkElementData(sender))
    End Sub

    Private Sub ChildMoveEditUpdateKeyDown_Event(sender As Object, e As Input.KeyEventArgs)
        ViewModel.ChildMoveEditUpdateKeyDown_Event(New Models.FrameworkElementData(sender), e)
    End Sub

    Private Sub ChildMoveEditCancelKeyDown_Event(sender As Object, e As Input.KeyEventArgs)
        ' Cancelling needs only the key arguments, so the sender is not passed on.
        ViewModel.ChildMoveEditCancelKeyDown_Event(e)
    End Sub

#End Region

#Region "Motor Move Edit Events"
    Private Sub MotorMoveEditSpikeListSelectionChanged_Event(sender As Object, e As SelectionChangedEventArgs)
        ViewModel.MotorMoveEditSpikeListSelectionChanged_Event(e)
    End Sub

#Region "OSC Library selection events"
    Private Sub loadOSCLibraryCommand_Clicked(sender As Object, e As RoutedEventArgs)
        ViewModel.loadOSCLibraryCommand_Clicked(New MODELS.FrameworkElementData(sender))
    End Sub




#End Region

#End Region

#End Region

    Private Sub DeleteMovement_Click(sender As Object, e As RoutedEventArgs)
        '#badcode
        'Look!  Code in the view...
        ViewModel.DeleteMovement_Click()
    End Sub

    Private Sub copyMeOver_Click(sender As Object, e As RoutedEventArgs)
        ViewModel.CopyToGroup_Click()
    End Sub

    Private Sub SubmitOnReturnClick(sender As Object, e As Input.KeyEventArgs)
        ViewModel.EnterSubmit(sender, e)
    End Sub

    Private Sub AnalyzeMovement_Click(sender As Object, e As RoutedEventArgs)
        ViewModel.AnalyzeMovement(New Models.FrameworkElementData(sender))
    End Sub

    Private Sub HandleDoneEditingCell(sender As Object, e As DataGridCellEditEndingEventArgs)
        'fixes column sizing bug - when you resize a column in a Datagrid during a cell edit, the other columns get messed up
        Dim dgt = TryCast(e.Column.Header, String)
        If dgt IsNot Nothing Then
            If dgt = "Type" Then
                e.Column.Width = 40
            End If
        End If

    End Sub

    Private Sub HandlePreppingCellForEdit(sender As Object, e As DataGridPreparingCellForEditEventArgs)
        ' Widens the "Type" column just before its cell switches into edit mode.
        ' HandleDoneEditingCell narrows it again afterwards.
        Dim dgt = TryCast(e.Column.Header, String)
        If dgt IsNot Nothing Then
            If dgt = "Type" Then
                e.Column.Width = 150
            End If
        End If
    End Sub

End Class
End Namespace
