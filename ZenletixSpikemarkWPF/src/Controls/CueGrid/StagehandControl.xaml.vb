' Shows one stagehand as a column header cell in the cue grid and lets the user select it, run
' context-menu commands, duplicate it and drag its column to a new position. Selection lives in
' the shared IStagehandSelectionManager passed to the constructor: clicks write the stagehand's
' view model into it, the menu commands read from it, and the border brush is bound to it. A drag
' runs as a left-button press, mouse moves and a release, which share the pixel fields below and
' must come in that order. Size changes are passed back to CueGridLogic so the grid can resize the
' cell.
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Data
Imports System.Windows.Documents
Imports System.Windows.Input
Imports System.Windows.Media
Imports Zenletix.SpikemarkCore
Imports Zenletix.SpikemarkWPF.Commands.StagehandCommands
Imports Zenletix.SpikemarkWPF.Converters
Imports Zenletix.SpikemarkWPF.ViewModels
Imports Zenletix.SpikemarkWPF.ViewModels.Stagehands

Namespace Controls.CueGrid
    Public Class StagehandControl
        Implements IGridCell

        ''' <summary>
        ''' The stagehand this cell shows; it can be replaced through Data and is the converter
        ''' parameter for the selection border.
        ''' </summary>
        Private _stagehand As Stagehand
        Private _logic As CueGridLogic
        ''' <summary>
        ''' Drag state: _oldX is the column centre at press time, _refX is the mouse X at press, and
        ''' _newX is the latest mouse X during the move, all in this control's coordinates.
        ''' </summary>
        Private _isDragging As Boolean
        Private _oldX As Double
        Private _refX As Double
        Private _newX As Double
        Private _selectedColumn As Column
        Private _columnWidth As Double
        Private _adornerLayer As AdornerLayer
        Private _adorner As Adorner
        Private _selectionManager As IStagehandSelectionManager


        Private _deleteCmd As RemoveStagehandCommand
        Private _toggleActiveCmd As ToggleActiveCommand
        Private _addToLibraryCmd As AddLibraryMachineCommand
        Private _updateMotorFirmwareCmd As UpdateMotorFirmwareCommand
        Private _moveToPositionCmd As MoveMotorToPositionCommand
        Private _addMotorToGroupCmd As AddMotorToGroupCommand

        ''' <summary>
        ''' All three arguments are stored before Loaded or SizeChanged can fire, because those
        ''' handlers use the selection manager and the logic.
        ''' </summary>
        Sub New(ByVal stagehandContext As Stagehand, ByVal logic As CueGridLogic, selectionManager As IStagehandSelectionManager)
            InitializeComponent()
            _stagehand = stagehandContext
            cntStagehand.Content = _stagehand
            DataContext = _stagehand
            _logic = logic
            _selectionManager = selectionManager

            BindContextMenuCommands()
        End Sub

        ''' <summary>
        ''' Each command gets the selection manager, not this cell's stagehand, so a menu item acts
        ''' on whatever is currently selected. This is why the right-click handler selects first.
        ''' </summary>
        Private Sub BindContextMenuCommands()
            _deleteCmd = New RemoveStagehandCommand(_selectionManager)
            _toggleActiveCmd = New ToggleActiveCommand(_selectionManager)
            _addToLibraryCmd = New AddLibraryMachineCommand(_selectionManager)
            _updateMotorFirmwareCmd = New UpdateMotorFirmwareCommand(_selectionManager)
            _moveToPositionCmd = New MoveMotorToPositionCommand(_selectionManager)
            _addMotorToGroupCmd = New AddMotorToGroupCommand(_selectionManager)

            mnuDelete.Command = _deleteCmd
            mnuIsActive.Command = _toggleActiveCmd
            mnuAddToLibrary.Command = _addToLibraryCmd
            mnuUpdateFirmware.Command = _updateMotorFirmwareCmd
            mnuMoveToPos.Command = _moveToPositionCmd
            mnuAddToGroup.Command = _addMotorToGroupCmd
        End Sub

        Private Sub BindBorderToStagehandSelection()
            ' Clearing first means each call, from Loaded or from the Data setter, starts with no
            ' border binding.
            BindingOperations.ClearBinding(selectedBorder, Control.BorderBrushProperty)

            Dim selectBinding As New Binding("SelectedStagehand.BackingStagehand")
            selectBinding.Source = _selectionManager
            Dim selectConverter As New SelectedToBrushConverter
            selectBinding.Converter = selectConverter
            ' The converter gets this cell's stagehand as its parameter, so the brush can depend
            ' on whether the selection's backing stagehand is this one.
            selectBinding.ConverterParameter = _stagehand
            BindingOperations.SetBinding(selectedBorder, Border.BorderBrushProperty, selectBinding)
        End Sub

        Public Sub OnStagehandClick(sender As Object, args As RoutedEventArgs)
            _selectionManager.SelectedStagehand = GetStagehandVm(sender.DataContext)
        End Sub

        Private Sub Button_OnPreviewMouseRightButtonUp(sender As Object, e As MouseButtonEventArgs)
            _selectionManager.SelectedStagehand = GetStagehandVm(sender.DataContext)
            ' The event is left unhandled so the right-click still goes on to open the context
            ' menu, which then acts on the stagehand that was just selected.
            e.Handled = False
        End Sub

        Public ReadOnly Property ColumnHeaderObject As Object Implements IGridCell.ColumnHeaderObject
            Get
                Return _stagehand
            End Get
        End Property

        Public Property Data As Object Implements IGridCell.Data
            Get
                Return _stagehand
            End Get
            Set(value As Object)
                ' If the same object is set again, the content is not reset and the border is not
                ' rebound.
                If value Is _stagehand Then
                    Return
                End If
                _stagehand = value
                cntStagehand.Content = _stagehand
                BindBorderToStagehandSelection()
            End Set
        End Property

        Public ReadOnly Property Presenter As FrameworkElement Implements IGridCell.Presenter
            Get
                Return Me
            End Get
        End Property

        Public ReadOnly Property RowHeaderObject As Object Implements IGridCell.RowHeaderObject
            Get
                ' The cell belongs only to a column, so it has no row header.
                Return Nothing
            End Get
        End Property

        Private Sub StagehandControl_GotKeyboardFocus(sender As Object, e As KeyboardFocusChangedEventArgs) Handles Me.GotKeyboardFocus
            ' Any TextBox inside the cell selects all of its text when it takes keyboard focus.
            If TypeOf e.OriginalSource Is TextBox Then
                CType(e.OriginalSource, TextBox).SelectAll()
            End If
        End Sub

        Private Sub StagehandControl_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
            BindBorderToStagehandSelection()
        End Sub

        Private Sub StagehandControl_SizeChanged(sender As Object, e As SizeChangedEventArgs) Handles Me.SizeChanged
            _logic.ForceCellResize(Me)
        End Sub

        ''' <summary>
        ''' The cell reports that it is always expanded, and values assigned to it are ignored.
        ''' </summary>
        Public Property IsExpanded As Boolean Implements IGridCell.IsExpanded
            Get
                Return True
            End Get
            Set(value As Boolean)
            End Set
        End Property


        ''' <summary>
        ''' Picks the matching AddNew method from the runtime type of the stagehand; a stagehand of
        ''' any other type is not duplicated.
        ''' </summary>
        Private Sub mnuDuplicate_Click(sender As Object, e As RoutedEventArgs)
            If TypeOf _stagehand Is Motor Then
                Show.Instance.Stagehands.AddNewMotor(_stagehand, False)
            End If
            If TypeOf _stagehand Is MotorGroup Then
                Show.Instance.Stagehands.AddNewMotorGroup(_stagehand, False)
            End If
            If TypeOf _stagehand Is Fx Then
                Show.Instance.Stagehands.AddNewFx(_stagehand, False)
            End If
            If TypeOf _stagehand Is OSCStagehand Then
                Show.Instance.Stagehands.AddNewOSCStagehand(_stagehand, False)
            End If
        End Sub

        Private Sub StagehandControlButton_PreviewMouseLeftButtonDown(sender As Object, e As System.Windows.Input.MouseButtonEventArgs)
            _isDragging = True
            _selectionManager.SelectedStagehand = GetStagehandVm(sender.DataContext)
            ' Finds the grid column whose header is this control; its width drives the reorder
            ' thresholds below.
            _selectedColumn = _logic.Columns.Find(Function(value As Column) value.Header.Equals(Me))
            _columnWidth = _selectedColumn.DesiredWidth
            ' Left edge of the button in this control plus half the column width, which gives the
            ' column centre; for example, a button at 4 in a 120-wide column gives 64.
            _oldX = CType(sender, Button).TransformToAncestor(Me).Transform(New Point(0, 0)).X + (_columnWidth / 2)
            _refX = Mouse.GetPosition(Me).X
            _adornerLayer = AdornerLayer.GetAdornerLayer(Me)
            _adorner = New MotorReorderAdorner(Me, _refX)
            _adornerLayer.Add(_adorner)
            ' The adorner is added hidden, so a simple click shows no ghost until the mouse has
            ' moved.
            _adorner.Visibility = Visibility.Hidden
        End Sub

        Private Sub StagehandControlButton_PreviewMouseMove(sender As Object, e As MouseEventArgs)
            If _isDragging Then
                _newX = Mouse.GetPosition(Me).X
                _adorner.RenderTransform = New TranslateTransform(Mouse.GetPosition(Me).X - _refX, 0)
                ' The ghost appears once the mouse is 5 or more pixels from where the press
                ' happened; for example, going from 40 to 46 shows it, while going from 40 to 43
                ' does not.
                If (Math.Abs(_newX - _refX) < 5) = False Then
                    _adorner.Visibility = Visibility.Visible
                End If
            End If
        End Sub

        Private Sub StagehandControlButton_PreviewMouseLeftButtonUp(sender As Object, e As MouseButtonEventArgs)
            _isDragging = False
            Dim travel As Double = _newX - _oldX
            Dim index As Integer = _logic.Columns.IndexOf(_selectedColumn)
            ' Leaving the own column's half-width, each neighbour is crossed when the remaining
            ' travel passes half that neighbour's width, and its full width is then used up.
            ' Example with all widths at 100 and travel 180: 180 becomes 130, which is more than
            ' 50, so the column moves right and 30 is left; 30 is not more than 50, so the loop
            ' stops after one step.
            If travel > _columnWidth / 2 Then
                travel -= _columnWidth / 2
                For a As Integer = index + 1 To _logic.Columns.Count - 1
                    If travel > _logic.Columns.Item(a).DesiredWidth / 2 Then
                        travel -= _logic.Columns.Item(a).DesiredWidth
                        _logic.MoveColumnRight(_selectedColumn)
                    Else
                        Exit For
                    End If
                Next
            ElseIf travel < -(_columnWidth / 2) Then
                travel += _columnWidth / 2
                For a As Integer = index - 1 To 0 Step -1
                    If travel < -(_logic.Columns.Item(a).DesiredWidth / 2) Then
                        travel += _logic.Columns.Item(a).DesiredWidth
                        _logic.MoveColumnLeft(_selectedColumn)
                    Else
                        Exit For
                    End If
                Next
            End If
            ' The positions are reset so the next press starts from zero.
            _oldX = 0
            _newX = 0
            If (_adorner IsNot Nothing) Then
                _adornerLayer.Remove(_adorner)
            End If
        End Sub

        Private Sub ChildStagehandClick(sender As Object, e As MouseButtonEventArgs)
            _selectionManager.SelectedStagehand = GetStagehandVm(sender.DataContext)
        End Sub

        ''' <summary>
        ''' The selection holds stagehand view models, while the buttons here carry the stagehands.
        ''' </summary>
        Private Function GetStagehandVm(stagehand As Stagehand) As StagehandVM
            ' Assumes the application's main window is a MainWindow, whose FilterableStagehands
            ' maps a stagehand to its view model.
            Return CType(Application.Current.MainWindow, MainWindow).FilterableStagehands.GetStagehandVmFromStagehand(stagehand)
        End Function

    End Class
End Namespace
