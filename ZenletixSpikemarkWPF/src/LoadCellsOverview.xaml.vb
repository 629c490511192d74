Imports Zenletix.SpikemarkWPF.ViewModels
Imports Zenletix.SpikemarkWPF.ViewModels.Stagehands

Imports System.ComponentModel
Imports System.Windows.Input
Imports System.Windows.Controls

Class LoadCellsOverview

    ''' <summary>
    ''' Create a new Load Cell overview panel.
    ''' </summary>
    Sub New(vm As LoadCellOverviewViewModel)
        ' This call is required by the designer.
        InitializeComponent()

        Me.DataContext = vm
    End Sub

    Private Sub HandleLoadCellMouseDown(sender As Object, e As MouseButtonEventArgs)
        ' Marking the event handled keeps the ListView's own selection handling from running.
        ' Selection goes through the view model instead.
        e.Handled = True

        Dim listViewItem = TryCast(sender, ListViewItem) ' cast can be invalid if cursor is in transition state (between click events)
        If listViewItem IsNot Nothing Then
            Dim selectedVM = TryCast(listViewItem.DataContext, MotorVM)
            If selectedVM IsNot Nothing Then
                ' Relies on the view model set in the constructor. Items whose DataContext is not
                ' a MotorVM are ignored.
                DirectCast(DataContext, LoadCellOverviewViewModel).ChangeSelection(selectedVM)
            End If
        End If
    End Sub

End Class
