' Shows every machine in the shared MachineLibrary as a row of tiles and keeps that row in step
' with the library's Items collection. On Loaded the tiles are rebuilt and a CollectionChanged
' handler is attached; on Unloaded it is detached. Each tile is a MachineLibraryItemControl whose
' DataContext is a MachineLibraryItemVM wrapping one library item. The view model relays the
' item's Name and Thumbnail changes to bindings and switches between presentation and edit
' controls through IsEditing.
Imports System.Collections.Specialized
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Input
Imports Zenletix.SpikemarkCore
Imports Zenletix.SpikemarkCore.MachineLibrary
Imports Zenletix.SpikemarkWPF.Commands.StagehandCommands

Namespace Controls.Library
    Partial Public Class MachineLibraryControl
        Inherits UserControl

        Property StagehandCommands As StagehandCommands

        Public Sub New(ByVal stagehandCommands As StagehandCommands)
            InitializeComponent()

            Me.StagehandCommands = stagehandCommands

            ' The add button binds against this control, so it can reach StagehandCommands; the
            ' rest of the control keeps its default DataContext.
            AddLibraryBtn.DataContext = Me
        End Sub

        Private Sub MnuDeleteMachine_OnClick(sender As Object, e As RoutedEventArgs)
            ' The menu item's DataContext is cast straight to a MachineLibraryItem, so any other
            ' DataContext raises InvalidCastException.
            Dim vm = CType(CType(sender, MenuItem).DataContext, MachineLibraryItem)
            MachineLibrary.Instance.Remove(vm)
            ' The library is saved straight after the removal. Any tile for the item disappears
            ' through LibraryChanged if Items changes, not here.
            MachineLibrary.Instance.SaveAsDefaultLibary()
        End Sub

        Private Sub MachineLibraryControl_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
            ' Loaded can fire more than once, so the row is rebuilt from scratch rather than
            ' appended to.
            lstItems.Children.Clear()
            AddNewItems(MachineLibrary.Instance.Items)
            ' Removing the handler before adding it means repeated Loaded events leave exactly one
            ' subscription.
            RemoveHandler MachineLibrary.Instance.Items.CollectionChanged, AddressOf LibraryChanged
            AddHandler MachineLibrary.Instance.Items.CollectionChanged, AddressOf LibraryChanged
        End Sub

        Private Sub MachineLibraryControl_Unloaded(sender As Object, e As RoutedEventArgs) Handles Me.Unloaded
            RemoveHandler MachineLibrary.Instance.Items.CollectionChanged, AddressOf LibraryChanged
        End Sub

        ''' <summary>
        ''' Only Add and Remove are mirrored. Replace, Move and Reset actions leave the tiles
        ''' unchanged until the next Loaded.
        ''' </summary>
        Private Sub LibraryChanged(sender As Object, e As NotifyCollectionChangedEventArgs)
            If e.Action = NotifyCollectionChangedAction.Add Then
                AddNewItems(e.NewItems)
            End If

            If e.Action = NotifyCollectionChangedAction.Remove Then
                RemoveOldItems(e.OldItems)
            End If
        End Sub

        ''' <summary>
        ''' Tiles are matched to removed items by reference through each tile's view model. Every
        ''' child is assumed to be a MachineLibraryItemControl with a MachineLibraryItemVM
        ''' DataContext.
        ''' </summary>
        Private Sub RemoveOldItems(oldItems As IList)
            Dim childrenToRemove As New List(Of MachineLibraryItemControl)

            For Each oldItem In oldItems
                For Each child In lstItems.Children
                    If CType(CType(child, MachineLibraryItemControl).DataContext, ViewModels.MachineLibraryItemVM).LibraryItem Is oldItem Then childrenToRemove.Add(CType(child, MachineLibraryItemControl))
                Next
            Next

            ' Matches are collected first and removed afterwards, so the Children collection is
            ' not changed while it is being enumerated.
            For Each child In childrenToRemove
                lstItems.Children.Remove(child)
            Next
        End Sub

        Private Sub AddNewItems(newItems As IList)
            For Each item As MachineLibraryItem In newItems
                Dim vm As New ViewModels.MachineLibraryItemVM
                Dim control As New MachineLibraryItemControl
                control.DataContext = vm
                vm.LibraryItem = item
                lstItems.Children.Add(control)
            Next
        End Sub

        ''' <summary>
        ''' Turns the vertical wheel into horizontal scrolling, two lines per notch. Wheel up
        ''' (positive Delta) scrolls left.
        ''' </summary>
        Private Sub OnScrollViewerMouseWheel(sender As Object, e As MouseWheelEventArgs)
            If e.Delta > 0 Then
                scrollItems.LineLeft()
                scrollItems.LineLeft()
            Else
                scrollItems.LineRight()
                scrollItems.LineRight()
            End If
        End Sub
    End Class

End Namespace

Namespace Controls.Library.ViewModels
    ''' <summary>
    ''' Adapts one MachineLibraryItem for a tile's bindings. It holds the edit-mode flag and
    ''' forwards the item's change notifications.
    ''' </summary>
    Public Class MachineLibraryItemVM
        Inherits BaseComponent

        Private _isEditing As Boolean = False

        Private _item As MachineLibraryItem

        Public Property LibraryItem As MachineLibraryItem
            Get
                Return _item
            End Get
            Set(value As MachineLibraryItem)
                ' Setting the same item again does nothing. Otherwise the old item's handler is
                ' detached so it no longer drives this view model.
                If value IsNot _item Then
                    If _item IsNot Nothing Then RemoveHandler _item.PropertyChanged, AddressOf ItemPropertyChanged

                    _item = value

                    AddHandler _item.PropertyChanged, AddressOf ItemPropertyChanged

                    ' Name and Thumbnail are read through the item, so they are re-announced
                    ' whenever the item is swapped.
                    NotifyPropertyChanged("Name")
                    NotifyPropertyChanged("Thumbnail")
                End If
            End Set
        End Property

        Public Property IsEditing As Boolean
            Get
                Return _isEditing
            End Get
            Set(value As Boolean)
                If value <> _isEditing Then
                    _isEditing = value
                    NotifyPropertyChanged("IsEditing")
                    ' Both visibility properties are computed from IsEditing, so they must be
                    ' announced together with it. Hidden keeps the layout space reserved when
                    ' switching modes.
                    NotifyPropertyChanged("PresentationControlsVisibility")
                    NotifyPropertyChanged("EditControlsVisibility")
                End If
            End Set
        End Property

        Public ReadOnly Property PresentationControlsVisibility As Visibility
            Get
                Return If(IsEditing, Visibility.Hidden, Visibility.Visible)
            End Get
        End Property

        Public ReadOnly Property EditControlsVisibility As Visibility
            Get
                Return If(IsEditing, Visibility.Visible, Visibility.Hidden)
            End Get
        End Property

        Public Property Name As String
            Get
                ' With no item attached, the tile shows the placeholder text instead of failing.
                Return If(_item Is Nothing, "Null Machine", _item.Name)
            End Get
            Set(value As String)
                ' This raises no notification itself. Bindings refresh only when the item reports
                ' its own PropertyChanged, which ItemPropertyChanged forwards.
                If _item IsNot Nothing AndAlso Not value = _item.Name Then
                    _item.Name = value
                End If
            End Set
        End Property

        Public Property Thumbnail As Byte()
            Get
                Return If(_item Is Nothing, Nothing, _item.Thumbnail)
            End Get
            Set(value As Byte())
                If _item IsNot Nothing Then
                    _item.Thumbnail = value
                End If
            End Set
        End Property

        ''' <summary>
        ''' Only Name and Thumbnail are relayed; other item properties are not exposed here.
        ''' </summary>
        Private Sub ItemPropertyChanged(sender As Object, e As PropertyChangedEventArgs)
            If e.PropertyName = "Name" Then
                NotifyPropertyChanged("Name")
            End If

            If e.PropertyName = "Thumbnail" Then
                NotifyPropertyChanged("Thumbnail")
            End If
        End Sub

        Public Sub DeleteClicked()
            Dim msg = MessageBox.Show("Do you want to delete " & Name & " from the Machine Library?", "Delete Machine", MessageBoxButton.YesNo)

            ' The dialog offers only Yes and No, so any answer other than No removes the item. No
            ' save is made here.
            If Not msg = MessageBoxResult.No Then
                MachineLibrary.Instance.Remove(_item)
            End If
        End Sub
    End Class
End Namespace
