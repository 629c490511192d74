' Code-behind for a tree of cues that keeps the current cue scrolled into view and scrolls the
' tree while something is dragged near its top or bottom edge. The constructor stores the view
' model, makes it the data context and listens for its property changes. A change of CurrentCueVm
' leads to ScrollToCue, which finds that cue's container on the dispatcher and brings it into
' view. DragOver finds the tree's inner ScrollViewer through a depth-first visual search and
' shifts its offset by an amount chosen from the pointer's distance to the nearest edge.
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports Zenletix.SpikemarkWPF.Models
Imports Zenletix.SpikemarkWPF.ViewModels

Namespace Controls.CueList
''' <summary>
''' Interaction logic for CueListControl.xaml
''' </summary>
Partial Public Class CueListControl
    Private Const Tolerance As Double = 20
    Private Const FastTolerance As Double = 40

    Private Const Offset As Double = 10
    Private Const FastOffset As Double = 30

    Public Sub New(vm As ICuesListViewModelSource)
        InitializeComponent()
        _ViewModel = vm
        DataContext = ViewModel
        ' The cast means the view model passed in must be a CuesControlViewModel; any other
        ' implementation of the interface throws here.
        AddHandler CType(ViewModel, CuesControlViewModel).PropertyChanged, AddressOf HandleViewModelPropertyChanged
    End Sub

    Private Sub HandleViewModelPropertyChanged(ByVal sender As Object, ByVal e As PropertyChangedEventArgs)
        If e.PropertyName = NameOf(CuesControlViewModel.CurrentCueVm) Then
            ScrollToCue(CType(ViewModel, CuesControlViewModel).CurrentCueVm)
        End If
    End Sub
    Public ReadOnly Property ViewModel As ICuesListViewModelSource

    Public Sub ScrollToCue(ByVal cue As CueVM)
        ' Invoke runs the lookup synchronously on the dispatcher, so the container search touches
        ' the tree on its own thread.
        GetADispatcher().Invoke(
                Sub()
                    Dim element As TreeViewItem = FindTreeViewItem(CuesTv, cue)
                    If element Is Nothing Then Return
                    element.BringIntoView()
                End Sub) 'BringIntoView seems more reliable than TreeViewItem.Focus.
    End Sub

    Private Function FindTreeViewItem(ByVal treeView As ItemsControl, ByVal dataItem As Object) _
            As System.Windows.Controls.TreeViewItem
        ' Only this ItemsControl's own generator is asked, so a cue nested under another tree
        ' item, or one with no generated container, yields Nothing and ScrollToCue does nothing.
        Return TryCast(treeView.ItemContainerGenerator.ContainerFromItem(dataItem), TreeViewItem)
    End Function

    Private Function GetADispatcher() As System.Windows.Threading.Dispatcher
        ' Falls back to the calling thread's dispatcher when no application object exists.
        Return If(My.Application IsNot Nothing, My.Application.Dispatcher, System.Windows.Threading.Dispatcher.CurrentDispatcher)
    End Function

    Private Sub CuesTv_DragOver(sender As Object, e As DragEventArgs)
        Dim treeView As TreeView = DirectCast(sender, TreeView)
        Dim sv As ScrollViewer = FindVisualChild(Of ScrollViewer)(treeView)
        If sv Is Nothing Then Return
        Dim posInTreeView = e.GetPosition(treeView)
        ' The first band that matches wins: Y=5 scrolls up 10, Y=30 scrolls up 30; with a height
        ' of 400, Y=390 scrolls down 10 and Y=370 down 30.
        If posInTreeView.Y < Tolerance Then
            sv.ScrollToVerticalOffset(sv.VerticalOffset - Offset)
        ElseIf posInTreeView.Y < FastTolerance Then
            sv.ScrollToVerticalOffset(sv.VerticalOffset - FastOffset)
        ElseIf posInTreeView.Y > treeView.ActualHeight - Tolerance Then
            sv.ScrollToVerticalOffset(sv.VerticalOffset + Offset)
        ElseIf posInTreeView.Y > treeView.ActualHeight - FastTolerance Then
            sv.ScrollToVerticalOffset(sv.VerticalOffset + FastOffset)
        End If
    End Sub

    Private Function FindVisualChild(Of T As DependencyObject)(ByVal parent As DependencyObject) As T
        ' The search is depth-first and returns the first match, so an outer ScrollViewer is found
        ' before any nested one.
        For i As Integer = 0 To VisualTreeHelper.GetChildrenCount(parent) - 1
            Dim child As DependencyObject = VisualTreeHelper.GetChild(parent, i)
            If child IsNot Nothing AndAlso TypeOf child Is T Then
                Return DirectCast(child, T)
            Else
                Dim grandChild As T = FindVisualChild(Of T)(child)
                If grandChild IsNot Nothing Then
                    Return grandChild
                End If
            End If
        Next
        Return Nothing
    End Function

End Class

End Namespace
