' Ties a FlyOver to the selected item of a ListBox, so that moving up or down changes both the
' selection and the panel's anchor. Position remembers the list box and anchors the panel to the
' container of its selected item. MoveUp and MoveDown change the selection with wraparound and
' re-anchor the panel. IsActive reports whether a list box is remembered, and ClearSelection
' forgets it and detaches the panel.
Imports System.Windows.Controls
Imports System.Windows.Input
Namespace Models
    Public Class ListBoxFlyOverHelper
        Private _flyOver As FlyOver
        Private _currentListBox As ListBox
        Private _currentListBoxItem As ListBoxItem

        Public ReadOnly Property IsActive As Boolean
            Get
                Return _currentListBox IsNot Nothing
            End Get
        End Property

        Public Sub New(flyOver As FlyOver)
            _flyOver = flyOver
        End Sub

        Public Sub Position(lstBox As ListBox)
            If lstBox Is Nothing Then Return
            _currentListBox = lstBox
            ' The list box is remembered even when no valid item is selected, so IsActive becomes
            ' true and MoveUp/MoveDown still work; only the panel placement is skipped.
            If _currentListBox.SelectedIndex < 0 OrElse _currentListBox.SelectedIndex >= _currentListBox.Items.Count Then Return
            _currentListBoxItem = _currentListBox.ItemContainerGenerator.ContainerFromIndex(_currentListBox.SelectedIndex)
            ' ContainerFromIndex gives Nothing when no container has been generated for that item,
            ' and the panel then stays where it was.
            If _currentListBoxItem Is Nothing Then Return
            _flyOver.Position(_currentListBoxItem)
        End Sub

        Public Sub MoveUp()
            If _currentListBox IsNot Nothing Then
                Dim index = _currentListBox.SelectedIndex - 1
                ' Wraps from the first item to the last. With nothing selected (-1), the index
                ' becomes -2 and also wraps to the last item.
                index = If(index < 0, _currentListBox.Items.Count - 1, index)
                SelectNewChildItem(index)
            End If
        End Sub

        Public Sub MoveDown()
            If _currentListBox IsNot Nothing Then
                Dim index = _currentListBox.SelectedIndex + 1
                ' Wraps from the last item back to index 0. With nothing selected (-1), the
                ' selection moves to 0.
                index = If(index >= _currentListBox.Items.Count, 0, index)
                SelectNewChildItem(index)
            End If
        End Sub

        Public Function CurrentSelectedItem() As Object
            If _currentListBox Is Nothing OrElse _currentListBox.SelectedItems.Count = 0 Then Return Nothing
            Return _currentListBox.SelectedItems(0)
        End Function

        Public Sub ClearSelection()
            _currentListBox = Nothing
            _currentListBoxItem = Nothing
            _flyOver.ClearSelection()
        End Sub

        Private Sub SelectNewChildItem(newIndex As Integer)
            If _currentListBox Is Nothing Then Return
            _currentListBox.SelectedIndex = newIndex
            _currentListBoxItem = _currentListBox.ItemContainerGenerator.ContainerFromIndex(_currentListBox.SelectedIndex)

            Dim req = New TraversalRequest(FocusNavigationDirection.Next)
            req.Wrapped = True
            _flyOver.Position(_currentListBoxItem)
        End Sub
    End Class
End Namespace
