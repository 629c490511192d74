' A grid cell that shows one cue movement and lets the user edit its target position by typing, by
' picking a spike from a dialog, or by adding a clamped increment. It also offers commands to
' load, run and remove the movement, pick an OSC command and copy one child motor movement to the
' rest of a group. The shared CueGridLogic supplies the cue for the cell's row and is told to
' resize cells and rebuild rows when the control's size or contents change. For a GroupMovement,
' each handler acts on the child MotorMovement taken from the clicked element's DataContext, not
' on the group itself.
Imports System.Windows

Namespace Controls.CueGrid
Public Class MovementControl
    Inherits System.Windows.Controls.UserControl
    Implements Zenletix.SpikemarkWPF.Controls.CueGrid.IGridCell
    ''' <summary>
    ''' The movement shown in this cell; it is also what Data returns.
    ''' </summary>
    Private _movement As Zenletix.SpikemarkCore.Movements.Movement
    Private _logic As CueGridLogic
    ''' <summary>
    ''' Set by any key release in the position box and cleared once the typed text has been handled,
    ''' so that focus loss commits only after an edit.
    ''' </summary>
    Private _positionTextChanged As Boolean = False
    ''' <summary>
    ''' The registered property name is "IsExpanded" and the default is True; IsExpanded reads and
    ''' writes through this field.
    ''' </summary>
    Public Shared IsCollapsedProperty As DependencyProperty = DependencyProperty.Register("IsExpanded", GetType(Boolean), GetType(MovementControl), New PropertyMetadata(True))

    Public Sub New(movement As Zenletix.SpikemarkCore.Movements.Movement, logic As CueGridLogic)
        Me.InitializeComponent()
        Me._movement = movement
        ' The movement becomes the content of cntMovement, so that element's template displays it.
        Me.cntMovement.Content = Me._movement
        Me._logic = logic
    End Sub

    ''' <summary>
    ''' The stagehand picks the grid column, and the movement's cue (RowHeaderObject) picks the row.
    ''' </summary>
    Public ReadOnly Property ColumnHeaderObject As Object Implements IGridCell.ColumnHeaderObject
        Get
            Return Me._movement.Stagehand
        End Get
    End Property

    Public ReadOnly Property RowHeaderObject As Object Implements IGridCell.RowHeaderObject
        Get
            Return CueGridLogic.GetMovementCue(Me._movement)
        End Get
    End Property


    Public Property Data As Object Implements IGridCell.Data
        Get
            Return Me._movement
        End Get
        Set(value As Object)
            ' Content is reassigned only when a different movement object arrives, so the same
            ' reference does not rebuild the presenter.
            If value IsNot Me._movement Then
                Me._movement = DirectCast(value, Zenletix.SpikemarkCore.Movements.Movement)
                Me.cntMovement.Content = Me._movement
            End If
        End Set
    End Property

    Public ReadOnly Property Presenter As FrameworkElement Implements IGridCell.Presenter
        Get
            Return Me
        End Get
    End Property

    Private Sub btnSpikeSelection_Click(sender As Object, e As System.Windows.RoutedEventArgs)
        Dim mv As Zenletix.SpikemarkCore.Movements.Movement
        If TypeOf Me._movement Is Zenletix.SpikemarkCore.Movements.GroupMovement Then
            mv = DirectCast(sender.DataContext, Zenletix.SpikemarkCore.Movements.MotorMovement)
        Else
            mv = Me._movement
        End If

        ' The stagehand is cast to Motor, so this handler expects a motor movement, or a group
        ' child that is one.
        Dim ssDlg As New SpikeSelectionDialog(CType(CType(mv, Zenletix.SpikemarkCore.Movements.MotorMovement).Stagehand, Zenletix.SpikemarkCore.Motor))
        ssDlg.ShowDialog()

        ' The position changes only when the dialog was accepted; cancel or close leaves it as it
        ' was.
        If ssDlg.DialogResult = True Then

            Dim selectedSpike As Zenletix.SpikemarkCore.Spikes.Spike = ssDlg.SelectedSpike
            mv.Position = selectedSpike

        End If

    End Sub

    Private Sub ampsHistory_Click(sender As Object, e As System.Windows.RoutedEventArgs)
        Dim mv As Zenletix.SpikemarkCore.Movements.Movement
        If TypeOf Me._movement Is Zenletix.SpikemarkCore.Movements.GroupMovement Then
            mv = DirectCast(sender.DataContext, Zenletix.SpikemarkCore.Movements.MotorMovement)
        Else
            mv = Me._movement
        End If

    End Sub
    Private Sub GroupAnalyze_Click(sender As Object, e As System.Windows.RoutedEventArgs)

    End Sub

    Private Sub MovementControl_GotKeyboardFocus(sender As Object, e As System.Windows.Input.KeyboardFocusChangedEventArgs) Handles Me.GotKeyboardFocus
        If TypeOf e.OriginalSource Is System.Windows.Controls.TextBox Then
            ' Selecting all of the focused box's text lets typing replace the old value instead of
            ' adding to it.
            CType(e.OriginalSource, System.Windows.Controls.TextBox).SelectAll()
        End If
    End Sub

    Private Sub MovementControl_SizeChanged(sender As Object, e As System.Windows.SizeChangedEventArgs) Handles Me.SizeChanged
        ' A size change must reach the shared grid logic so that the row's height and the cell
        ' layout are updated.
        Me._logic.ForceCellResize(Me)
    End Sub

    Private Sub btnRemove_Click(sender As Object, e As System.Windows.RoutedEventArgs)
        ' The cue is looked up before removal because it is needed both for the prompt text and
        ' for the row refresh that follows.
        Dim cue As Zenletix.SpikemarkCore.Cue = CueGridLogic.GetMovementCue(Me._movement)
        Dim confirmation As MessageBoxResult = MessageBox.Show("Do you want to remove " & Me._movement.Stagehand.Name & " from Cue #" & cue.ID, "Remove Movement", MessageBoxButton.YesNo, MessageBoxImage.Question, MessageBoxResult.Yes)
        If confirmation = MessageBoxResult.Yes Then
            ' The movement is taken out of the sequence step that runs it, and the cue's row is
            ' rebuilt.
            CType(Me._movement.Executor, Zenletix.SpikemarkCore.SequenceStep).Children.Remove(Me._movement)
            Me._logic.RefreshCueRow(cue)
        End If
    End Sub
    Private Sub txtCuePosition_PreviewLostKeyboardFocus(sender As System.Object, e As System.Windows.Input.KeyboardFocusChangedEventArgs)
        If Me._positionTextChanged Then
            Dim mv As Zenletix.SpikemarkCore.Movements.Movement
            If TypeOf Me._movement Is Zenletix.SpikemarkCore.Movements.GroupMovement Then
                mv = DirectCast(sender.DataContext, Zenletix.SpikemarkCore.Movements.MotorMovement)
            Else
                mv = Me._movement
            End If

            ' The flag is cleared before parsing, so a second focus loss with no new keystrokes
            ' does nothing.
            Me._positionTextChanged = False
            Dim txt As System.Windows.Controls.TextBox = DirectCast(sender, System.Windows.Controls.TextBox)
            Dim pos As New Zenletix.SpikemarkCore.Spikes.Spike
            Dim typedValue As Double
            ' Parsing uses the current culture. On success a new Spike replaces the position and
            ' the caret moves to the end. On failure the box is reset to the current position
            ' value, so invalid text never reaches the movement.
            If Double.TryParse(txt.Text, typedValue) Then
                pos.Value = typedValue
                DirectCast(mv, Zenletix.SpikemarkCore.Movements.MotorMovement).Position = pos

                txt.Select(txt.Text.Length, 0)
            Else
                txt.Text = DirectCast(mv, Zenletix.SpikemarkCore.Movements.MotorMovement).Position.Value
            End If
        End If
    End Sub

    Public Property IsExpanded As Boolean Implements IGridCell.IsExpanded
        Get
            Return Me.GetValue(MovementControl.IsCollapsedProperty)
        End Get
        Set(value As Boolean)

            Me.SetValue(MovementControl.IsCollapsedProperty, value)

        End Set
    End Property


    Private Sub txtCuePosition_PreviewKeyUp(sender As Object, e As System.Windows.Input.KeyEventArgs)
        ' Any key release, including arrows or Tab, counts as a change; the value is only checked
        ' later, when focus leaves the box.
        Me._positionTextChanged = True
    End Sub

    Private Sub mnuLoad_Click(sender As Object, e As RoutedEventArgs)
        ' The log entry is written before Load is called, so it appears even if loading then
        ' fails.
        ActivityLog.Instance.AddLogItem(New LogItem(Me, "Loading Movement #" & CueGridLogic.GetMovementCue(Me._movement).ID & " for " & Me._movement.Stagehand.Name, System.Diagnostics.TraceEventType.Information))
        Me._movement.Load()
    End Sub


    Private Sub mnuRun_Click(sender As Object, e As RoutedEventArgs)
        Me._movement.Go()
    End Sub

    Private Sub copyMeOver_Click(sender As Object, e As RoutedEventArgs)
        ' The clicked child motor movement is passed to the group, which is Data cast to
        ' GroupMovement.
        CType(Me.Data, Zenletix.SpikemarkCore.Movements.GroupMovement).SetChildrenMovements(DirectCast(sender.DataContext, Zenletix.SpikemarkCore.Movements.MotorMovement))
    End Sub
    Private Sub loadOSCLibrarayCommand_Clicked(sender As Object, e As RoutedEventArgs)
        Dim libraryDlg As New OSCCommandLibraryDialog(CType(Me._movement.Stagehand, Zenletix.SpikemarkCore.OSCStagehand))
        libraryDlg.ShowDialog()

        If libraryDlg.DialogResult = True Then
            Dim selectedCommand As Zenletix.SpikemarkCore.OpenSoundControl.Command = libraryDlg.SelectedCommand
            ' The position must be an OSCMessageSpike; only the chosen command's message string is
            ' copied into it.
            CType(Me._movement.Position, Zenletix.SpikemarkCore.OSCMessageSpike).MessageString = selectedCommand.MessageString
        End If

    End Sub


    Private Sub IncrementalAdd_Click(sender As Object, e1 As RoutedEventArgs)
        Dim actuatorMovement As Zenletix.SpikemarkCore.Movements.MotorMovement
        ' Only motor movements support increments; for any other movement type this handler does
        ' nothing.
        actuatorMovement = TryCast(Me._movement, Zenletix.SpikemarkCore.Movements.MotorMovement)
        If actuatorMovement IsNot Nothing Then
            Dim incrementDialog As New PositionIncrementDialog(actuatorMovement)
            incrementDialog.Owner = My.MyWpfExtension.Application.MainWindow
            incrementDialog.WindowStartupLocation = WindowStartupLocation.CenterOwner
            If incrementDialog.ShowDialog = True Then
                Dim increment As Double = 0
                ' If the text does not parse, TryParse leaves increment at 0, so the position is
                ' only clamped.
                Double.TryParse(incrementDialog.txtInc.Text, increment)
                ActivityLog.Instance.AddLogItem(New LogItem(Me, "Incrementing Move Position By: " & increment, System.Diagnostics.TraceEventType.Information))
                Dim newPosition As Double
                ' The new value is clamped to the motor's range. For example, a position of 90
                ' plus an increment of 20 gives 110, which becomes MaxForward if that is 100. A
                ' negative increment that goes below MinReverse is raised to MinReverse.
                newPosition = actuatorMovement.Position.Value + increment
                If newPosition > actuatorMovement.Motor.Position.MaxForward Then
                    newPosition = actuatorMovement.Motor.Position.MaxForward
                End If
                If newPosition < actuatorMovement.Motor.Position.MinReverse Then
                    newPosition = actuatorMovement.Motor.Position.MinReverse
                End If

                actuatorMovement.Position.Value = newPosition
            End If
        End If
    End Sub
End Class
End Namespace
