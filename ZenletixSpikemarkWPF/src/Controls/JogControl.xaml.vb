' Code-behind that passes mouse events from the jog view to its view model, and widens the "Type"
' column of a data grid while one of its cells is being edited. The view model is read from
' jogControlDp's DataContext on first use and then cached, so the handlers must not fire before
' that DataContext is set.
Imports System.Windows.Controls
Imports System.Windows.Input
Imports Zenletix.SpikemarkWPF.Models
Imports Zenletix.SpikemarkWPF.ViewModels
Imports System
Imports AB3D

Namespace Controls
Partial Public Class JogControl
    Private _qpDataContext As Object
    Dim _jogSelectBlock As Boolean = False
    Private _viewModel As JogControlViewModel
    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

    End Sub

    Private ReadOnly Property ViewModel As JogControlViewModel
        Get
            ' The view model is cached after the first read, so a DataContext replaced later is
            ' not picked up.
            If _viewModel Is Nothing Then
                _viewModel = CType(Me.jogControlDp.DataContext, JogControlViewModel)
            End If
            Return _viewModel
        End Get
    End Property

    Private Sub MultiSelectButtonClick(sender As Object, e As MouseButtonEventArgs)
        ViewModel.MultiSelectButtonClick(New FrameworkElementData(sender), e)
    End Sub

    Private Sub GroupChildSelectedMouseUp(sender As Object, e As MouseButtonEventArgs)
        ViewModel.GroupChildSelectedMouseUp(New FrameworkElementData(sender), e)
    End Sub

    Private Sub GroupChildSelectedMouseDown(sender As Object, e As MouseButtonEventArgs)
        ViewModel.GroupChildSelectedMouseDown(e)
    End Sub

    ''' <summary>
    ''' The two column handlers work as a pair: starting an edit widens the "Type" column to 150,
    ''' and ending it narrows it back to 40. Other headers fall through, and so do non-string
    ''' headers, where TryCast gives Nothing.
    ''' </summary>
    Private Sub HandleDoneEditingCell(sender As Object, e As DataGridCellEditEndingEventArgs)
        Select Case TryCast(e.Column.Header, String)
            Case "Type"
                e.Column.Width = 40
        End Select
    End Sub

    Private Sub HandlePreppingCellForEdit(sender As Object, e As DataGridPreparingCellForEditEventArgs)
        Select Case TryCast(e.Column.Header, String)
            Case "Type"
                e.Column.Width = 150
        End Select
    End Sub

End Class
End Namespace
