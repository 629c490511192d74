' Lets the user set up a single move for one stagehand whose backing object is either a motor or a
' motor group, and load or run it. The constructor works out which kind it has, clears that
' object's move-to-position state and builds a fresh movement for the window to edit. For a group,
' only the first child movement is edited, and it is copied into every child before the whole
' group movement is passed on. Closing the window unloads the movement and soft-stops the motor or
' group.
Option Strict On
Option Explicit On

Imports System.ComponentModel
Imports System.Windows
Imports Zenletix.SpikemarkCore
Imports Zenletix.SpikemarkWPF.ViewModels.Stagehands

''' <summary>
''' Interaction logic for MoveToPositionDialog.xaml
''' </summary>
Partial Public Class MoveToPositionDialog
    Inherits Window
    Implements INotifyPropertyChanged

    ''' <summary>
    ''' The constructor sets at most one of _motor and _motorGroup. The handlers branch on whichever
    ''' is not Nothing and do nothing if neither is.
    ''' </summary>
    Private _motor As Motor
    Private _motorMove As Movements.MotorMovement

    Private _motorGroup As MotorGroup
    ''' <summary>
    ''' Holds the whole group movement, while MotorMove refers to its first child, so edits made in
    ''' the dialog land in that child.
    ''' </summary>
    Private _groupMove As Movements.GroupMovement

    Private _name As String
    Public Property MotorMove As Movements.MotorMovement
        Get
            Return _motorMove
        End Get
        Set(value As Movements.MotorMovement)
            _motorMove = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(MotorMove)))
        End Set
    End Property

    Public Property StagehandName As String
        Get
            Return _name
        End Get
        Set(value As String)
            _name = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(StagehandName)))
        End Set
    End Property

    Public Sub New(stagehand As StagehandVM)
        InitializeComponent()

        ' The dialog is its own binding source, so the XAML bindings to StagehandName and
        ' MotorMove's position, speed, acceleration, ramp and total time resolve against these
        ' properties.
        Me.DataContext = Me

        Dim motor = TryCast(stagehand.BackingStagehand, Motor)
        If motor IsNot Nothing Then
            _motor = motor
            _motorGroup = Nothing
            _motor.RemoveTheMTSMove()

            MotorMove = New Movements.MotorMovement(_motor)
            StagehandName = _motor.Name
        End If

        Dim group = TryCast(stagehand.BackingStagehand, MotorGroup)
        If group IsNot Nothing Then
            _motor = Nothing
            _motorGroup = group
            _motorGroup.RemoveTheMTSMove()

            _groupMove = New Movements.GroupMovement(_motorGroup, True)
            MotorMove = CType(_groupMove.Children(0), Movements.MotorMovement)
            StagehandName = _motorGroup.Name
        End If

    End Sub

    Private Sub LoadMovement_OnClick(sender As Object, e As RoutedEventArgs)
        If _motor IsNot Nothing Then
            _motor.LoadMovement(MotorMove)
        End If

        If _motorGroup IsNot Nothing Then
            ' Every child, including the first one, which is MotorMove itself, gets a copy of the
            ' edited values, so all motors in the group load the same settings.
            For Each m In _groupMove.Children
                CType(m, Movements.MotorMovement).CopyFrom(MotorMove)
            Next

            _motorGroup.LoadMovement(_groupMove)
        End If
    End Sub

    Private Sub RunMovement_OnClick(sender As Object, e As RoutedEventArgs)
        If _motor IsNot Nothing Then
            _motor.RunMovement(MotorMove)
        End If

        If _motorGroup IsNot Nothing Then
            ' The copy is repeated here so the group runs with the current edits rather than with
            ' whatever was copied at the last load.
            For Each m In _groupMove.Children
                CType(m, Movements.MotorMovement).CopyFrom(MotorMove)
            Next

            _motorGroup.RunMovement(_groupMove)
        End If
    End Sub

    Private Sub MoveToPositionDialog_OnClosing(sender As Object, e As CancelEventArgs)
        If _motor IsNot Nothing Then
            ' The dialog's movement is unloaded before stopping, so it does not stay loaded after
            ' closing.
            _motor.UnloadMovement(_motorMove)
            _motor.SoftStop()
        End If

        If _motorGroup IsNot Nothing Then
            _motorGroup.UnloadMovement(_groupMove)
            _motorGroup.SoftStop()
        End If
    End Sub

    Private Sub IncrementalAdd_Click(sender As Object, e As RoutedEventArgs)
        If _motorMove IsNot Nothing Then
            Dim stepSize As Double = 0.0
            Dim dialog As PositionIncrementDialog = New PositionIncrementDialog(_motorMove)
            dialog.Owner = Me
            Dim r As Nullable(Of Boolean) = dialog.ShowDialog

            ' A Nullable Boolean that is Nothing or False counts as False here, so cancelling the
            ' increment dialog leaves the position untouched.
            If r Then

                ' If the text does not parse, stepSize becomes 0, so the position is only clamped
                ' to the limits.
                Double.TryParse(dialog.txtInc.Text, stepSize)
                ActivityLog.Instance.AddLogItem(New LogItem(Me, "Incrementing Move Position By: " & CStr(stepSize), TraceEventType.Information))

                ' The result is clamped to the motor's MinReverse to MaxForward range. For
                ' example, Position 95 plus a step of 10 gives 105, which is cut back to a
                ' MaxForward of 100.
                Dim newPosition = _motorMove.Position.Value + stepSize
                If newPosition > _motorMove.Motor.Position.MaxForward Then
                    newPosition = _motorMove.Motor.Position.MaxForward
                End If

                If newPosition < _motorMove.Motor.Position.MinReverse Then
                    newPosition = _motorMove.Motor.Position.MinReverse
                End If

                MotorMove.Position.Value = newPosition

            End If
        End If
    End Sub

#Region "Event Forwarding"

    ''' <summary>
    ''' Raised by the MotorMove and StagehandName setters so the window's bindings refresh.
    ''' </summary>
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

#End Region


End Class
