' Lets the user reorder the cue grid's columns: the move buttons ask the shared CueGridLogic to
' shift the selected column, then SetListSource rebuilds the list from its new order.
Imports System.Collections.ObjectModel

Public Class StagehandDisplayOrderEditor

    Private _columns As ObservableCollection(Of Zenletix.SpikemarkWPF.Controls.CueGrid.Column)

    Private _cueGridLogic As Zenletix.SpikemarkWPF.Controls.CueGrid.CueGridLogic


    Public Sub New(ByVal cueGridLogic As Zenletix.SpikemarkWPF.Controls.CueGrid.CueGridLogic)

        InitializeComponent()

        ' The list shows a copy of the columns, so it reflects reordering only when SetListSource
        ' rebuilds it.
        _columns = New ObservableCollection(Of Zenletix.SpikemarkWPF.Controls.CueGrid.Column)(cueGridLogic.Columns)

        lstStagehandDisplayOrders.ItemsSource = _columns

        _cueGridLogic = cueGridLogic

    End Sub

    Private Sub btnOK_Click(sender As System.Object, e As System.Windows.RoutedEventArgs)

        Me.DialogResult = True

    End Sub

    Private Sub btnMoveUp_Click(sender As System.Object, e As System.Windows.RoutedEventArgs)

        ' Moving up in this list moves the column left in the grid.
        _cueGridLogic.MoveColumnLeft(lstStagehandDisplayOrders.SelectedItem)

        SetListSource()

    End Sub

    Private Sub btnMoveDown_Click(sender As System.Object, e As System.Windows.RoutedEventArgs)

        _cueGridLogic.MoveColumnRight(lstStagehandDisplayOrders.SelectedItem)

        SetListSource()

    End Sub

    Private Sub SetListSource()

        ' The selection is kept so the moved column stays selected for repeated moves; restoring
        ' it works because the rebuilt collection holds the same column objects.
        Dim selectedItem = lstStagehandDisplayOrders.SelectedItem

        _columns = New ObservableCollection(Of Zenletix.SpikemarkWPF.Controls.CueGrid.Column)(_cueGridLogic.Columns)

        lstStagehandDisplayOrders.ItemsSource = Nothing

        lstStagehandDisplayOrders.ItemsSource = _columns

        lstStagehandDisplayOrders.SelectedItem = selectedItem

    End Sub

End Class
