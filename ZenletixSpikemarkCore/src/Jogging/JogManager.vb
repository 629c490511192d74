' Holds the shared jogging state and rules for every jog manager, plus a manager that does nothing
' for when nothing can be jogged. The base class stores the selection and an IsJogging flag that
' raises PropertyChanged only when its value changes. It also keeps a stopwatch, restarted by
' StartJog, that throttles speed changes, and an increment offset that EndJog clears. Subclasses
' supply the selection check in SetStagehandsToJog, which the constructor calls, and the device
' work in PrepJog, HandleNewJogSpeed and IncrementJogPosition. Paddle speeds are centred on 128,
' and JogDirection and JogVelocity split them into a direction and a magnitude.
Imports System.Collections.Immutable
Imports System.ComponentModel


Namespace Jogging
    Public MustInherit Class BaseJogManager
        Inherits BaseComponent
        Implements IJogManager
        Public Const GROUP_PADDLE_JOG_THROTTLE As Integer = 3
        Public Const POSITION_FORMAT_STRING As String = "##################.0"
        ''' <summary>
        ''' Midpoint of the paddle range: speeds at or above it jog in direction 1, speeds below it
        ''' in direction 0.
        ''' </summary>
        Public ZERO_SPEED As Integer = 128
        ''' <summary>
        ''' Shared, so changing it alters the throttle window of every manager at once.
        ''' </summary>
        Public Shared JOG_THROTTLE_PERIOD As Integer = 250
        Private _selectedStagehands As IdentityStagehandList
        Private _isJogging As Boolean = False

        ''' <summary>
        ''' A single list returned by every call to the default JoggingPositions, so subclasses
        ''' without positions all hand back the same instance.
        ''' </summary>
        Private ReadOnly emptyPositions As Object = New List(Of Position)
        Private ReadOnly _jogStopWatch As New Stopwatch
        Private _lastSpeed As Integer


        Public Sub New(ByVal stagehandList As IdentityStagehandList)
            ' This overridable call runs before the derived class's field initializers and
            ' constructor body. Overrides may therefore rely only on their argument and on base
            ' members.
            SetStagehandsToJog(stagehandList)
        End Sub

        Protected ReadOnly Property JogStopWatch As Stopwatch
            Get
                Return _jogStopWatch
            End Get
        End Property

        Public Overridable ReadOnly Property JoggingPositions As List(Of Position) Implements IJogManager.JoggingPositions
            Get
                Return CType(emptyPositions, List(Of Position))
            End Get
        End Property


        Public MustOverride Sub PrepJog() Implements IJogManager.PrepJog
        Public Overridable Sub StartJog(startSpeed As Integer) Implements IJogManager.StartJog
            SetIsJogging(True)
            ' Because the stopwatch restarts here, ChangeJogSpeed holds back any speed change made
            ' within 250 ms of the start.
            _jogStopWatch.Restart()
        End Sub

        Public Overridable Sub EndJog() Implements IJogManager.EndJog
            _jogStopWatch.Stop()
            SetIsJogging(False)
            ' Clearing the offset makes the next jog's IncrementAmount start at "0.0".
            IncrementOffset = 0
        End Sub

        Public Overridable Function ChangeJogSpeed(newSpeed As Integer) As Integer Implements IJogManager.ChangeJogSpeed
            ' Inside the window the request is dropped and the last accepted speed is returned.
            ' E.g. with calls at 0, 100 and 300 ms after a restart, the first two return the
            ' previous speed; the third is applied and restarts the window.
            If (Me._jogStopWatch.ElapsedMilliseconds < JOG_THROTTLE_PERIOD) Then
                Return _lastSpeed
            End If
            HandleNewJogSpeed(newSpeed)
            _lastSpeed = newSpeed
            _jogStopWatch.Restart()
            Return _lastSpeed
        End Function

        Private _Children As ImmutableList(Of IJogManager) = ImmutableList(Of IJogManager).Empty
        Public Overridable ReadOnly Property Children As ImmutableList(Of IJogManager)
            Get
                Return _Children
            End Get
        End Property

        Public Property SelectedStagehands As IList(Of Stagehand) Implements IJogManager.SelectedStagehands
            Get
                ' Returns Nothing instead of throwing when no selection is stored.
                If _selectedStagehands Is Nothing Then Return Nothing
                Return _selectedStagehands.Items
            End Get
            Set(value As IList(Of Stagehand))

            End Set
        End Property

        Public ReadOnly Property Stagehands As IdentityStagehandList Implements IJogManager.Stagehands
            Get
                Return _selectedStagehands
            End Get
        End Property

        Protected Sub SetStagehands(ByVal stagehandList As IdentityStagehandList)
            _selectedStagehands = stagehandList
        End Sub

        Public ReadOnly Property IsAnythingSelected() As Boolean Implements IJogManager.IsAnythingSelected
            Get
                Return Me._selectedStagehands IsNot Nothing AndAlso Not Me._selectedStagehands.IsEmpty
            End Get
        End Property

        Public Overridable ReadOnly Property JoggingName As String Implements IJogManager.JoggingName
            Get
                ' Expects a stored selection. One item shows its own name; zero items or several
                ' show "Multi-Jog".
                If _selectedStagehands.Items.Count = 1 Then
                    Return (_selectedStagehands.Items.First()).Name
                End If
                Return "Multi-Jog"
            End Get
        End Property

        Public MustOverride ReadOnly Property JoggingPosition As String Implements IJogManager.JoggingPosition

        Public Overridable ReadOnly Property JoggingFaults As String Implements IJogManager.JoggingFaults
            Get
                ' The query runs again on each Count call. No faulted items give " ", and two
                ' faulted items give "FAULT(2)".
                Dim faultedMotors = From m In Stagehands.Items
                                    Where m.IsFaulted

                If faultedMotors.Count <= 0 Then
                    Return " "
                End If
                Return $"FAULT({faultedMotors.Count()})"
            End Get
        End Property

        Protected Function FormatSinglePosition(ByVal position As Position) As String
            If position Is Nothing Then Return ""
            ' One decimal place followed by the unit symbol, e.g. a value of 12.34 gives "12.3"
            ' plus its symbol.
            Return $"{position.Value:F1}{position.Symbol}"
        End Function

        Protected Function FormatMultiplePositions(ByVal positions As IList(Of Position)) As String
            Dim positionsMax As Position
            Dim positionsMin As Position

            ' Both start at the first element. An empty list leaves both Nothing, the loop is
            ' skipped, and the result is just ":".
            positionsMax = positions.FirstOrDefault
            positionsMin = positions.FirstOrDefault

            For Each position In positions
                If position.Value > positionsMax.Value Then positionsMax = position
                If position.Value < positionsMin.Value Then positionsMin = position
            Next

            ' The lowest value comes first, e.g. values 4.0, 1.5 and 3.2 give "1.5" and "4.0",
            ' each with its own symbol, joined by a colon.
            Return $"{FormatSinglePosition(positionsMin)}:{FormatSinglePosition(positionsMax)}"
        End Function

        Public Overridable ReadOnly Property IncrementAmount As String Implements IJogManager.IncrementAmount
            Get
                Return $"{Me.IncrementOffset:F1}"
            End Get
        End Property

        Public MustOverride Sub HandleNewJogSpeed(ByVal newSpeed As Integer)
        Public MustOverride Sub IncrementJogPosition(increment As Double, Optional delayStartMS As Integer = 700) Implements IJogManager.IncrementJogPosition

        Private _IncrementOffset As Double
        Protected Property IncrementOffset As Double
            Get
                Return _IncrementOffset
            End Get
            Set(value As Double)
                _IncrementOffset = value
            End Set
        End Property


        Public ReadOnly Property IsJogging As Boolean Implements IJogManager.IsJogging
            Get
                Return _isJogging
            End Get
        End Property

        Protected Sub SetIsJogging(ByVal value As Boolean)
            ' Raising the event only on a real change stops repeated EndJog calls from firing
            ' JogModule's IsJogging handler again.
            If value <> _isJogging Then
                _isJogging = value
                Me.NotifyPropertyChanged("IsJogging")
            End If
        End Sub

        Protected Function JogDirection(ByVal speed As Integer) As Integer
            Return If(speed >= ZERO_SPEED, 1, 0)
        End Function

        Protected Function JogVelocity(ByVal bipolarSpeed As Integer) As Integer
            ' Magnitude measured from the midpoint: 100 gives 28, 200 gives 72 and 128 gives 0.
            Return If(bipolarSpeed < ZERO_SPEED, ZERO_SPEED - bipolarSpeed, bipolarSpeed - ZERO_SPEED)
        End Function

        Protected MustOverride Sub SetStagehandsToJog(ByVal stagehandList As IdentityStagehandList)
    End Class

    ''' <summary>
    ''' Manager used when nothing can be jogged: every call does nothing, status reads "NO MOTOR"
    ''' with a blank position and blank faults, and IsAnythingSelected stays False, so JogModule
    ''' returns early from paddle and position changes.
    ''' </summary>
    Public Class EmptyJogManager
        Implements IJogManager

        Private emptyPositions As New List(Of Position)

        Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

        Public Property SelectedStagehands As IList(Of Stagehand) Implements IJogManager.SelectedStagehands

        Public ReadOnly Property Stagehands As IdentityStagehandList Implements IJogManager.Stagehands

        Public ReadOnly Property IsAnythingSelected As Boolean Implements IJogManager.IsAnythingSelected

        Public ReadOnly Property JoggingName As String Implements IJogManager.JoggingName
            Get
                Return "NO MOTOR"
            End Get
        End Property

        Public ReadOnly Property JoggingPosition As String Implements IJogManager.JoggingPosition
            Get
                Return " "
            End Get
        End Property

        Public ReadOnly Property JoggingFaults As String Implements IJogManager.JoggingFaults
            Get
                Return " "
            End Get
        End Property

        Public ReadOnly Property IncrementAmount As String Implements IJogManager.IncrementAmount

        Public ReadOnly Property IsJogging As Boolean Implements IJogManager.IsJogging

        Public ReadOnly Property JoggingPositions As List(Of Position) Implements IJogManager.JoggingPositions
            Get
                Return emptyPositions
            End Get
        End Property

        Public Sub PrepJog() Implements IJogManager.PrepJog
        End Sub

        Public Sub StartJog(startSpeed As Integer) Implements IJogManager.StartJog
        End Sub

        ''' <summary>
        ''' The body is empty, so this returns 0, the default for Integer.
        ''' </summary>
        Public Function ChangeJogSpeed(newSpeed As Integer) As Integer Implements IJogManager.ChangeJogSpeed
        End Function

        Public Sub IncrementJogPosition(increment As Double, Optional delayStartMS As Integer = 700) Implements IJogManager.IncrementJogPosition
        End Sub

        Public Sub EndJog() Implements IJogManager.EndJog
        End Sub
    End Class

End Namespace
