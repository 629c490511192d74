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

            ' Checks run in order and the first matching type wins. A stagehand of any other type
            ' does nothing.
            If TypeOf _stagehand Is Motor Then
                Dim newMov As New MotorMovement(_stagehand, _cue, False)
                ' newMov is not used afterwards. The cell is then resized through the logic so the
                ' grid relayouts.
                _logic.ForceCellResize(Me)
            ElseIf TypeOf _stagehand Is Fx Then
                Dim newMov As New FxMovement(_stagehand, _cue)
                _logic.ForceCellResize(Me)
            ElseIf TypeOf _stagehand Is Messenger Then
                Dim newMov As New MessengerMovement(_stagehand, _cue)
                _logic.ForceCellResize(Me)
            ElseIf TypeOf _stagehand Is OSCStagehand Then
                Dim newMov As New OSCMessageMovement(_stagehand, _cue)
                _logic.ForceCellResize(Me)
            ElseIf TypeOf _stagehand Is ModbusEffect Then
                Dim newMov As New ModbusWriteCoilMovement(_stagehand, _cue)
                _logic.ForceCellResize(Me)
            ElseIf TypeOf _stagehand Is MotorGroup Then
                Dim newMov As New GroupMovement(_stagehand, _cue, True)
                _logic.ForceCellResize(Me)
            End If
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
