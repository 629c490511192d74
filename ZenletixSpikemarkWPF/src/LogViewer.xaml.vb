Imports System.Windows
Imports System.Windows.Data
Imports System.Windows.Threading
Imports System.Windows.Controls
Imports System.Collections.ObjectModel
Imports Zenletix.SpikemarkWPF.Helpers
Imports ZENLETIX.Logging

Partial Public Class LogViewer : Inherits Window

    Private _list As New ObservableCollection(Of LogItem)

    Public Sub New()
        ' This call is required by the Windows Form Designer.
        InitializeComponent()
    End Sub

#Region " Loading Events "

    ''' <summary>
    ''' Hooks delegates, enumerates the existing log items
    '''     and adds them to the listview
    ''' </summary>
    Private Sub LogViewer_Loaded(ByVal sender As Object, ByVal e As RoutedEventArgs) _
      Handles Me.Loaded
        ' set the listview's itemsource,
        '   so we can modify _list and the listview sees the changes
        lstLog.ItemsSource = _list

        ' add the existing log items
        '   create a temp array because items may be modified while adding
        Dim listItems As LogItem() = ActivityLog.Items.ToArray()
        For Each item As LogItem In listItems
            AddLogItem(item)
        Next

        ' listen for changes
        AddHandler ActivityLog.Items.CollectionChanged, New Specialized.NotifyCollectionChangedEventHandler(AddressOf OnLogChanged)
    End Sub

    ''' <summary>
    ''' Matches AddLogItem and RemoveLogItem so BeginInvoke can pass one item to either.
    ''' </summary>
    Public Delegate Sub ChangeItems(ByVal item As LogItem)

    Private Sub AddLogItem(ByVal item As LogItem)
        _list.Add(item)
    End Sub

    Private Sub RemoveLogItem(ByVal item As LogItem)
        _list.Remove(item)
    End Sub

    Private Sub OnLogChanged(ByVal sender As Object, ByVal e As System.Collections.Specialized.NotifyCollectionChangedEventArgs)
        Select Case e.Action
            Case System.Collections.Specialized.NotifyCollectionChangedAction.Add
                For Each item As Object In e.NewItems
                    ' Changes to _list must run on the UI thread because the ListView is bound to
                    ' it, so each change is queued there. At equal priority, queued calls run in
                    ' the order the log raised them.
                    lstLog.Dispatcher.BeginInvoke(DispatcherPriority.Normal, New ChangeItems(AddressOf AddLogItem), item)
                Next
            Case System.Collections.Specialized.NotifyCollectionChangedAction.Remove
                For Each item As Object In e.OldItems
                    lstLog.Dispatcher.BeginInvoke(DispatcherPriority.Normal, New ChangeItems(AddressOf RemoveLogItem), item)
                Next
        End Select
    End Sub

    ''' <summary>
    ''' Removes the ActivityLog changed delegate
    ''' </summary>
    Private Sub LogViewer_Unloaded(ByVal sender As Object, ByVal e As RoutedEventArgs) _
      Handles Me.Unloaded
        ' A new delegate to the same method on the same instance compares equal, so this detaches
        ' the handler added in Loaded. Otherwise the log would keep calling this window after it
        ' closes.
        RemoveHandler ActivityLog.Items.CollectionChanged, New Specialized.NotifyCollectionChangedEventHandler(AddressOf OnLogChanged)
    End Sub

#End Region

#Region " Button Press Events "

    Private Sub lstLogHeader_Click(sender As Object, e As System.Windows.RoutedEventArgs)

        ' Column is Nothing on the filler header, so that click matches no column and leaves the
        ' sort unchanged.
        If TypeOf e.OriginalSource Is GridViewColumnHeader Then
            ' The default view of an ObservableCollection is a ListCollectionView. Setting
            ' CustomSort replaces any earlier sort, and clicking the same header again gives the
            ' same ascending order.
            Dim View As ListCollectionView = CType(CollectionViewSource.GetDefaultView(lstLog.ItemsSource), ListCollectionView)
            Dim Col As GridViewColumn = CType(e.OriginalSource, GridViewColumnHeader).Column
            If (Col Is colSeverity) Then
                View.CustomSort = New LogItemSeveritySorter()
            End If
            If (Col Is colSource) Then
                View.CustomSort = New LogItemSubjectSorter()
            End If
            If (Col Is colTime) Then
                View.CustomSort = New LogItemIDSorter()
            End If
        End If

    End Sub

#End Region


End Class
