' Shows one cue inside a cue-grid cell and connects the cell to the show-wide cue selection and to
' the grid logic that sizes and expands rows. The constructor and the Data setter put the cue into
' the content presenter, and the selection-border binding is built on Loaded and rebuilt whenever
' the cue is swapped. A right-click or focus on the content selects this cell's cue, while size
' changes and expander events are passed to CueGridLogic so rows and columns can adjust.
Imports Zenletix.SpikemarkCore
Imports Zenletix.SpikemarkWPF.Converters
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Data
Imports System.Windows.Input

Namespace Controls.CueGrid
Partial Public Class CueControl
    Implements IGridCell

    Private _cue As Cue
    Private _logic As CueGridLogic
    ''' <summary>
    ''' Registered under the name "IsExpanded" with a default of True, so a new cell starts
    ''' expanded; the IsExpanded property reads and writes this value.
    ''' </summary>
    Public Shared IsCollapsedProperty As DependencyProperty = DependencyProperty.Register("IsExpanded", GetType(Boolean), GetType(CueControl), New PropertyMetadata(True))
    Public Sub New(cue As Cue, logic As CueGridLogic)
        ' This call is required by the designer.
        InitializeComponent()
        ' Add any initialization after the InitializeComponent() call.
        _cue = cue
        Me.cntCue.Content = _cue
        _logic = logic
    End Sub
    Public ReadOnly Property ColumnHeaderObject As Object Implements IGridCell.ColumnHeaderObject
        Get
            Return Nothing
        End Get
    End Property

    Public Property Data As Object Implements IGridCell.Data
        Get
            Return _cue
        End Get
        Set(value As Object)
            ' Reference check: assigning the same cue again skips the content reset and the
            ' rebinding.
            If value Is _cue Then Exit Property
            _cue = value
            cntCue.Content = _cue
            ' The binding's converter parameter still holds the previous cue, so it has to be
            ' rebuilt for the new one.
            BindBorderToCueSelection()
        End Set
    End Property

    Public ReadOnly Property Presenter As FrameworkElement Implements IGridCell.Presenter
        Get
            Return Me
        End Get
    End Property

    Public ReadOnly Property RowHeaderObject As Object Implements IGridCell.RowHeaderObject
        Get
            Return _cue
        End Get
    End Property

    Private Sub BindBorderToCueSelection()
        ' Clearing first keeps a single binding, because this runs both on Loaded and on every cue
        ' change.
        BindingOperations.ClearBinding(selectedBorder, Control.BorderBrushProperty)
        Dim b = New Binding("SelectedCue") With {.Source = Show.Instance.CueSelectionManager}
        Dim con = New SelectedToBrushConverter
        b.Converter = con
        ' The converter gets the selected cue as its value and this cell's cue as its parameter,
        ' so only the matching cell's border brush changes.
        b.ConverterParameter = _cue
        BindingOperations.SetBinding(selectedBorder, Border.BorderBrushProperty, b)
    End Sub

    Private Sub CueControl_GotKeyboardFocus(sender As Object, e As KeyboardFocusChangedEventArgs) Handles Me.GotKeyboardFocus
        If TypeOf e.OriginalSource Is TextBox Then
            ' Typing into a newly focused field replaces its whole text rather than inserting at
            ' the caret.
            CType(e.OriginalSource, TextBox).SelectAll()
        End If
    End Sub
    Private Sub CueControl_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        BindBorderToCueSelection()
    End Sub

    Private Sub CueControl_MouseRightButtonDown(sender As Object, e As MouseButtonEventArgs) Handles Me.MouseRightButtonDown
        Show.Instance.CueSelectionManager.SelectedCue = _cue
    End Sub

    Private Sub CueControl_SizeChanged(sender As Object, e As SizeChangedEventArgs) Handles Me.SizeChanged
        ' Lets the grid logic re-measure the row and column this cell belongs to.
        _logic.ForceCellResize(Me)
    End Sub

    Private Sub btnLoad_Click(sender As Object, e As RoutedEventArgs)
        ActivityLog.Instance.AddLogItem(New LogItem(Me, "Load button.", TraceEventType.Information))
        Show.Instance.CueSelectionManager.LoadCueForGoButtons(_cue)
    End Sub

    Private Sub cntCue_GotFocus(sender As Object, e As RoutedEventArgs)
        Show.Instance.CueSelectionManager.SelectedCue = _cue
    End Sub

    Public Overrides Function ToString() As String
        Return "Cue Grid Cue #" & _cue.ID.ToString
    End Function

    Public Property IsExpanded As Boolean Implements IGridCell.IsExpanded
        Get
            Return CBool(GetValue(IsCollapsedProperty))
        End Get
        Set(value As Boolean)
            SetValue(IsCollapsedProperty, value)
        End Set
    End Property

    Private Sub expCue_Expanded(sender As Object, e As RoutedEventArgs)
        _logic.ExpandRow(_cue)
    End Sub

    Private Sub expCue_Collapsed(sender As Object, e As RoutedEventArgs)
        _logic.CollapseRow(_cue)
    End Sub

End Class
End Namespace
