' A window that charts drive statistics for one group movement. The constructor copies the given
' movement into a private cue on the first playback. The load button plays that cue and has each
' child motor's drive log stats for its movement. DriveStatsGraph then draws the chosen motor's
' results into StatsGraph. The motor, move-stat, mouse and zoom handlers only forward to the
' current GraphModel, which is replaced whenever another motor is picked.
Imports System.ComponentModel
Imports System.Runtime.CompilerServices
Imports System.Windows
Imports Zenletix.SpikemarkCore
Imports Zenletix.SpikemarkCore.Movements
Imports Zenletix.SpikemarkCore.Triggers
Imports Zenletix.SpikemarkWPF.Models
Imports System.Windows.Controls
Imports System.Windows.Input

Public Class GroupDriveStatsLogging
    Implements INotifyPropertyChanged

    ''' <summary>
    ''' The setter raises PropertyChanged only when a different instance is assigned, since the
    ''' check is by reference, so bindings refresh once per real change.
    ''' </summary>
    Public Property GroupMove() As GroupMovement
        Set(ByVal value As GroupMovement)
            If _groupMove IsNot value Then
                _groupMove = value
                NotifyPropertyChanged("GroupMove")
            End If
        End Set
        Get
            Return _groupMove
        End Get
    End Property


    Public Property WindowTitle() As String
        Set(ByVal value As String)
            If _windowTitle <> value Then
                _windowTitle = value
                NotifyPropertyChanged("WindowTitle")
            End If
        End Set
        Get
            Return _windowTitle
        End Get
    End Property

    Public Property GraphModel() As DriveStatsGraph
        Set(ByVal value As DriveStatsGraph)
            If _graphModel IsNot value Then
                _graphModel = value
                NotifyPropertyChanged("GraphModel")
            End If
        End Set
        Get
            Return _graphModel
        End Get
    End Property

    Private _pbManager As IPlaybackManager
    Private _c0 As Cue
    Private _groupMove As GroupMovement
    Private _windowTitle As String
    Private _graphModel As DriveStatsGraph

    Public Sub New(ByVal pbManager As IPlaybackManager, ByVal gMove As GroupMovement)

        ' This call is required by the designer.
        InitializeComponent()

        ' Bindings in the XAML resolve against this window's own properties, such as WindowTitle,
        ' GroupMove and GraphModel.
        Me.DataContext = Me

        _pbManager = pbManager
        Dim headCue As Cue = CType(gMove.GetHead(), Cue)

        WindowTitle = String.Format("{0} cue {1}", gMove.Stagehand.Name, headCue.CueNumber)

        ' Create a new cue
        _c0 = New Cue(0)
        ' The Go trigger of the first playback must execute a Sequence, or the cast throws
        ' InvalidCastException. A new step in that sequence receives the copied group movement, so
        ' the dialog works on the copy rather than on gMove.
        Dim st = CType(_c0.AddNewPlaybackGoTrigger(_pbManager.Playbacks(0)).Executee, Sequence).AddNewSequenceStep
        GroupMove = st.AddNewGroupMovement(CType(gMove.Motor, MotorGroup))
        GroupMove.CopyFrom(gMove)
        ' The graph starts on the first child motor movement, so the group movement needs at least
        ' one child, and the manager must be a concrete PlaybackManager for the cast to succeed.
        GraphModel = New DriveStatsGraph(CType(_pbManager, PlaybackManager), CType(GroupMove.Children(0), MotorMovement), StatsGraph)

    End Sub

    Private Sub LoadMovementClick(ByVal sender As Object, ByVal e As RoutedEventArgs)
        ' The private cue is loaded first, and then each child motor's drive is told to log stats
        ' for its own movement in that cue.
        _pbManager.LoadCue(_c0)
        For Each m As MotorMovement In GroupMove.Children
            m.Motor.Drive.LogStats(m)
        Next
    End Sub

    Private Sub SelectedMotorChanged(ByVal sender As Object, ByVal e As SelectionChangedEventArgs)

        ' Selection events that only remove items leave the current graph as it is.
        If e.AddedItems.Count < 1 Then Return

        Dim mMove As MotorMovement = TryCast(e.AddedItems(0), MotorMovement)
        If mMove Is Nothing Then Return

        ' Old drawings are cleared from the panel before a new DriveStatsGraph draws into it.
        StatsGraph.Children.RemoveRange(0, StatsGraph.Children.Count)
        GraphModel = New DriveStatsGraph(CType(_pbManager, PlaybackManager), mMove, StatsGraph)

    End Sub

    Private Sub SelectedMoveStatChanged(ByVal sender As Object, ByVal e As SelectionChangedEventArgs)
        ' SelectedIndex is -1 when the selection is cleared, and that value is passed on
        ' unchanged.
        Dim moveIndex As Integer = CType(sender, ListView).SelectedIndex
        GraphModel.SelectNewDriveHistory(moveIndex)
    End Sub

    Private Sub HandleMouseMovedOverGraph(sender As Object, e As MouseEventArgs)
        ' The position is taken relative to StatsGraph, the panel the graph draws into.
        GraphModel.DrawMouseCursor(e.GetPosition(StatsGraph))
    End Sub

    Private Sub HandleZoomGraphOut(sender As Object, e As RoutedEventArgs)
        GraphModel.ZoomGraphOut()
    End Sub

    Private Sub HandleZoomGraphIn(sender As Object, e As RoutedEventArgs)
        GraphModel.ZoomGraphIn()
    End Sub

    ''' <summary>
    ''' With no argument, CallerMemberName supplies the calling member's name, while the setters
    ''' pass their names explicitly.
    ''' </summary>
    Protected Overridable Sub NotifyPropertyChanged(<CallerMemberName> Optional propertyName As String = "")
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
End Class
