Imports System.Windows.Controls
Imports Zenletix.SpikemarkCore

Namespace Controls.CueGrid
    Partial Public Class EmptyMovementControl
        Implements IGridCell

        ''' <summary>
        ''' Cell where a stagehand column meets a cue row. Clicking creates a movement of the kind
        ''' matching the stagehand's type.
        ''' </summary>
        Private _stagehand As Stagehand
        Private _cue As Cue
        Private _logic As CueGridLogic

        Public Sub New(stagehand As Stagehand, cue As Cue, logic As CueGridLogic)
            MyBase.New()

            ' This call is required by the designer.
            InitializeComponent()

            ' Add any initialization after the InitializeComponent() call.
            _stagehand = stagehand
            _cue = cue
            _logic = logic
        End Sub
        ''' <summary>
        ''' The column key is the stagehand and the row key is the cue.
        ''' </summary>
        Public ReadOnly Property ColumnHeaderObject As Object Implements IGridCell.ColumnHeaderObject
            Get
                Return _stagehand
            End Get
        End Property

        Public Property Data As Object Implements IGridCell.Data
            Get
                Return Nothing
            End Get
            Set(value As Object)

            End Set
        End Property

        Public ReadOnly Property Presenter As System.Windows.FrameworkElement Implements IGridCell.Presenter
            Get
                Return Me
            End Get
        End Property

        Public ReadOnly Property RowHeaderObject As Object Implements IGridCell.RowHeaderObject
            Get
                Return _cue
            End Get
        End Property

        Private Sub Button1_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles Button1.Click

            ' The new movement goes into the cue's first sequence step; a cue without one first
            ' gets a step on playback 1. Checks run in order and the first matching type wins (a
            ' motor group is also a Motor, so plain motors exclude it). A stagehand of any other
            ' type does nothing.
            Dim sequenceStep As SequenceStep = _cue.GetChildrenOfType(Of SequenceStep)().FirstOrDefault()
            If sequenceStep Is Nothing Then sequenceStep = DirectCast(_cue.AddNewPlaybackGoTrigger(Show.Instance.PlaybackManager.GetPlaybackByNumber(1)).Executee, Sequence).AddNewSequenceStep
            If TypeOf _stagehand Is Motor AndAlso Not TypeOf _stagehand Is MotorGroup Then
                sequenceStep.AddNewMotorMovement(_stagehand)
            ElseIf TypeOf _stagehand Is Fx Then
                sequenceStep.AddNewFxMovement(_stagehand)
            ElseIf TypeOf _stagehand Is Messenger Then
                sequenceStep.AddNewMessengerMovement(_stagehand)
            ElseIf TypeOf _stagehand Is OSCStagehand Then
                sequenceStep.AddNewOSCMovement(_stagehand)
            ElseIf TypeOf _stagehand Is ModbusEffect Then
                sequenceStep.AddNewModbusWriteCoilMovement(_stagehand)
            ElseIf TypeOf _stagehand Is MotorGroup Then
                sequenceStep.AddNewGroupMovement(_stagehand)
            End If
            ' The grid shows the new movement once the cue's row is rebuilt.
            _logic.RefreshCueRow(_cue)
        End Sub

        Public Property IsExpanded As Boolean Implements IGridCell.IsExpanded
            Get
                Return True
            End Get
            Set(value As Boolean)

            End Set
        End Property
    End Class
End Namespace
