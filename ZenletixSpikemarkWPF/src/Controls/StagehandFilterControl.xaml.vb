' Filters a set of stagehands by combining three inputs: the tags selected in a list, the filters
' checked in a menu, and the text in a search box. UpdateFilter gathers these and passes them to
' FilterableSource.FilterBy. It runs when the tag selection changes, when a filter menu item is
' checked or unchecked, or when Enter is pressed in the search box. The control also acts as the
' ISelectedTagProvider for its TagCommands. Those commands are created or refreshed only once both
' AuthProvider and SelectionManager have been assigned, whatever order the properties are set in.
' The DataContext is the control itself, so its markup binds to these properties.
Imports System.Collections
Imports System.ComponentModel
Imports System.Runtime.CompilerServices
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media
Imports Zenletix.SpikemarkCore
Imports Zenletix.SpikemarkWPF.ViewModels
Imports Zenletix.SpikemarkWPF.ViewModels.Stagehands
Imports Zenletix.SpikemarkWPF.Commands.TagCommands
Imports Zenletix.SpikemarkWPF.Models

Namespace Controls
    Partial Public Class StagehandFilterControl
        Inherits UserControl
        Implements INotifyPropertyChanged, ISelectedTagProvider

        Private _tags As DataStructures.UniqueObservableList(Of Tag(Of StagehandVM))

        Private _filters As IEnumerable(Of Filter(Of StagehandVM))

        Private _filterableSource As IFilterable(Of StagehandVM)

        Private _tagCommands As Commands.TagCommands.TagCommands

        Private _tagManager As Models.StagehandTagManager

        Private _authProvider As IAuthorizationProvider

        Private _selectionManager As ViewModels.IStagehandSelectionManager

        Public Property Tags As DataStructures.UniqueObservableList(Of Tag(Of StagehandVM))
            Get
                Return _tags
            End Get
            Set(ByVal value As DataStructures.UniqueObservableList(Of Tag(Of StagehandVM)))
                If value IsNot _tags Then
                    _tags = value
                    ' The list is fed directly rather than through a binding, so replacing Tags
                    ' immediately replaces the displayed tags.
                    lstTags.ItemsSource = _tags
                    NotifyPropertyChanged("Tags")
                End If
            End Set
        End Property

        Public Property Filters As IEnumerable(Of Filter(Of StagehandVM))
            Get
                Return _filters
            End Get
            Set(ByVal Value As IEnumerable(Of Filter(Of StagehandVM)))
                If Value IsNot _filters Then
                    _filters = Value
                    ' Assigning a new sequence rebuilds the whole menu; the same instance is
                    ' ignored.
                    PopulateFilterMenu()
                End If
            End Set
        End Property

        Public Property FilterableSource As IFilterable(Of StagehandVM)
            Get
                Return _filterableSource
            End Get
            Set(ByVal value As IFilterable(Of StagehandVM))
                ' No filter is applied here; the new source is used at the next UpdateFilter call.
                If value IsNot _filterableSource Then
                    _filterableSource = value
                End If
            End Set
        End Property

        Public Property TagCommands As Commands.TagCommands.TagCommands
            Get
                Return _tagCommands
            End Get
            Set(ByVal value As Commands.TagCommands.TagCommands)
                If Not _tagCommands Is value Then
                    _tagCommands = value
                    NotifyPropertyChanged("TagCommands")
                End If
            End Set
        End Property

        ''' <summary>
        ''' Computed from the list selection, so in multi-select mode it returns the first selected
        ''' tag. The setter ignores values, which leaves the list as the only source.
        ''' </summary>
        Public Property SelectedExistingTag As Tag(Of StagehandVM) Implements ISelectedTagProvider.SelectedExistingTag
            Get
                Return lstTags.SelectedItem
            End Get
            Set(value As Tag(Of StagehandVM))
                'Do nothing                
            End Set
        End Property

        Public Property SelectedCommonTag As Tag(Of StagehandVM) Implements ISelectedTagProvider.SelectedCommonTag
            Get
                Return lstTags.SelectedItem
            End Get
            Set(value As Tag(Of StagehandVM))
                'Do nothing
            End Set
        End Property

        Public Property TagManager As Models.StagehandTagManager Implements ISelectedTagProvider.TagManager
            Get
                Return _tagManager
            End Get
            Set(ByVal Value As Models.StagehandTagManager)
                If Value IsNot _tagManager Then
                    _tagManager = Value
                    ' Changing the tag manager also refreshes the tag commands, which are given
                    ' this control as their provider.
                    UpdateTagCommands()
                    NotifyPropertyChanged("TagManager")
                End If
            End Set
        End Property

        Public Property AuthProvider As IAuthorizationProvider
            Get
                Return _authProvider
            End Get
            Set(value As IAuthorizationProvider)
                If Not _authProvider Is value Then
                    _authProvider = value
                    UpdateTagCommands()
                    NotifyPropertyChanged("AuthProvider")
                End If
            End Set
        End Property

        Public Property SelectionManager As ViewModels.IStagehandSelectionManager
            Get
                Return _selectionManager
            End Get
            Set(value As ViewModels.IStagehandSelectionManager)
                If Not _selectionManager Is value Then
                    _selectionManager = value
                    UpdateTagCommands()
                    NotifyPropertyChanged("SelectionManager")
                End If
            End Set
        End Property

        ''' <summary>
        ''' Nothing happens until both AuthProvider and _selectionManager are set. The first time, a
        ''' command set is created and announced. After that the same instance is updated, so
        ''' existing bindings to TagCommands keep working.
        ''' </summary>
        Private Sub UpdateTagCommands()
            If AuthProvider IsNot Nothing AndAlso _selectionManager IsNot Nothing Then
                If TagCommands Is Nothing Then
                    TagCommands = New Commands.TagCommands.TagCommands(Me, _selectionManager)
                Else
                    TagCommands.UpdateCommands(Me, _selectionManager)
                End If
            End If
        End Sub

        ''' <summary>
        ''' Keeps the order in which filters were checked; this order also sets the order of names
        ''' in the menu header.
        ''' </summary>
        Private _selectedFilters As New Collections.ObjectModel.ObservableCollection(Of Filter(Of StagehandVM))

        Private Sub OnFilterChange(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
            UpdateFilter()
            ' The selected-tag properties are computed from lstTags, so bindings to them are
            ' refreshed by hand whenever the selection changes.
            NotifyPropertyChanged("SelectedCommonTag")
            NotifyPropertyChanged("SelectedExistingTag")
        End Sub

        Public Sub New()
            ' This call is required by the designer.
            InitializeComponent()

            Me.DataContext = Me
        End Sub
        Private Sub AddSelectedFilter(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
            Dim filter = TryCast(CType(sender, FrameworkElement).Tag, Filter(Of StagehandVM))
            ' The Contains guard stops a filter from being added twice if Checked fires again for
            ' the same item.
            If filter IsNot Nothing AndAlso Not _selectedFilters.Contains(filter) Then
                _selectedFilters.Add(filter)
                UpdateFilter()
            End If
        End Sub
        Private Sub RemoveSelectedFilter(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
            Dim filter = TryCast(CType(sender, FrameworkElement).Tag, Filter(Of StagehandVM))
            If filter IsNot Nothing Then
                _selectedFilters.Remove(filter)
                UpdateFilter()
            End If
        End Sub

        Public Sub UpdateFilter()
            ' Without a source nothing is filtered, and the menu header is not updated either.
            If FilterableSource IsNot Nothing Then
                ' Each selected list item is cast to Tag(Of StagehandVM); an item of another type
                ' raises InvalidCastException.
                Dim tags = lstTags.SelectedItems.Cast(Of Object).[Select](Function(item) CType(item, Tag(Of StagehandVM)))
                Dim filters = GetCheckedFilters()
                UpdateFilterMenuHeader(filters)
                FilterableSource.FilterBy(tags, filters, txtSearch.Text)
            End If
        End Sub

        Private Sub OnSearchBoxKeyDown(ByVal sender As Object, ByVal e As KeyEventArgs)
            ' Only Enter applies the search, so typing does not refilter on every keystroke. Other
            ' keys are left unhandled so the text box still receives them.
            If (e.Key = Key.Enter) Or (e.Key = Key.Enter) Then
                UpdateFilter()
                e.Handled = True
            Else
                e.Handled = False
            End If
        End Sub

        Private Function GetCheckedFilters() As IEnumerable(Of Filter(Of StagehandVM))
            Return _selectedFilters
        End Function

        Private Sub UpdateFilterMenuHeader(ByVal selectedFilters As IEnumerable(Of Filter(Of StagehandVM)))
            ' With no filters checked, the header is cleared.
            If Not selectedFilters.Any Then
                mnuFilters.Header = ""
            Else
                ' Example: filters A and B build " A or B or " (11 characters). Cutting 3 from the
                ' end removes the trailing "or " and leaves " A or B " as the header.
                Dim filtersString = selectedFilters.Aggregate(" ", Function(current, f) current & $"{f.Name} or ")
                ' The header is set through the application dispatcher, which marshals the change
                ' onto the UI thread when the caller is on another thread.
                Application.Current.Dispatcher.Invoke(Sub() mnuFilters.Header = Left(filtersString, filtersString.Length - 3))
            End If
        End Sub

        Private Sub PopulateFilterMenu()
            mnuFilters.Items.Clear()

            For Each filter As Filter(Of StagehandVM) In Filters
                Dim menuItem As New MenuItem
                menuItem.Header = filter.Name
                menuItem.IsCheckable = True
                ' The filter is stored in Tag so the Checked and Unchecked handlers can recover it
                ' from the sender.
                menuItem.Tag = filter
                ' FindResource throws if no StyledMenuItem resource can be found from this
                ' control.
                menuItem.Style = CType(FindResource("StyledMenuItem"), Style)
                AddHandler menuItem.Checked, AddressOf AddSelectedFilter
                AddHandler menuItem.Unchecked, AddressOf RemoveSelectedFilter
                mnuFilters.Items.Add(menuItem)
            Next
        End Sub

        ''' <summary>
        ''' CallerMemberName supplies the name only when none is given; every caller here passes the
        ''' name explicitly.
        ''' </summary>
        Private Sub NotifyPropertyChanged(<CallerMemberName> Optional ByVal propertyName As String = "")
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
        End Sub
        Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

        ''' <summary>
        ''' This runs on the preview event so the wheel is taken before the list's own ScrollViewer
        ''' can scroll vertically. Marking it handled stops the normal vertical scroll, and each
        ''' notch becomes one line of horizontal movement.
        ''' </summary>
        Private Sub OnPreviewMouseWheel(ByVal sender As Object, ByVal e As MouseWheelEventArgs)
            Dim scrollViewer As ScrollViewer = Me.GetScrollViewer(lstTags)

            ' Before the list's template has been applied there is no ScrollViewer, and the wheel
            ' event passes through untouched.
            If Not scrollViewer Is Nothing Then
                If e.Delta < 0 Then
                    scrollViewer.LineRight()
                Else
                    scrollViewer.LineLeft()
                End If

                e.Handled = True
            End If
        End Sub

        ''' <summary>
        ''' Searches the visual tree depth-first, checking the element itself first, and returns the
        ''' first ScrollViewer it reaches. It returns Nothing if there is none.
        ''' </summary>
        Private Function GetScrollViewer(element As DependencyObject) As ScrollViewer
            If TypeOf element Is ScrollViewer Then
                Return CType(element, ScrollViewer)
            Else
                For i As Integer = 0 To (System.Windows.Media.VisualTreeHelper.GetChildrenCount(element) - 1)
                    Dim child As DependencyObject = System.Windows.Media.VisualTreeHelper.GetChild(element, i)
                    Dim result As ScrollViewer = Me.GetScrollViewer(child)

                    If Not result Is Nothing Then
                        Return result
                    End If
                Next

                Return Nothing
            End If
        End Function


    End Class

End Namespace
