Imports System.Windows
Imports Zenletix.SpikemarkCore
Imports Zenletix.SpikemarkWPF.Commands.StagehandCreationCommands

Namespace Controls.Library
    ''' <summary>
    ''' One machine library tile. MachineLibraryControl sets a MachineLibraryItemVM as its
    ''' DataContext. Clicking the tile adds the machine to the show.
    ''' </summary>
    Partial Public Class MachineLibraryItemControl

        ''' <summary>
        ''' Built once per tile from Show.Instance.Stagehands as it is when the tile is constructed.
        ''' </summary>
        Private ReadOnly _addMachineCmd As New AddMachineFromLibraryCommand(Show.Instance.Stagehands)

        Private ReadOnly Property ViewModel As ViewModels.MachineLibraryItemVM
            Get
                ' CType returns Nothing for an empty DataContext, and the handlers below would
                ' then fail. It throws InvalidCastException for any other view model type.
                Return CType(DataContext, ViewModels.MachineLibraryItemVM)
            End Get
        End Property

        Private Sub OnAddClick(sender As Object, e As RoutedEventArgs)
            ' An item the command rejects is ignored silently, with no message shown.
            If _addMachineCmd.CanExecute(ViewModel.LibraryItem) Then _addMachineCmd.Execute(ViewModel.LibraryItem)
        End Sub

        Private Sub OnRenameClick(sender As Object, e As RoutedEventArgs)
            ViewModel.IsEditing = True
        End Sub

        Private Sub OnNameLostFocus(sender As Object, e As RoutedEventArgs)
            ' Editing ends whenever the name field loses focus. Nothing here commits or reverts
            ' the name.
            ViewModel.IsEditing = False
        End Sub

        Private Sub OnDeleteClick(sender As Object, e As RoutedEventArgs)
            ViewModel.DeleteClicked()
        End Sub

    End Class
End Namespace
