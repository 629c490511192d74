''' <summary>
''' Tracks how many seconds a goable has left. State changes reported through PropertyChanged
''' restart or stop the stopwatch and fix the travel time; UpdateCountdown, called periodically,
''' then derives TimeRemaining from the current state.
''' </summary>
Public Class CountdownTimer
    Inherits BaseComponent

#Region "Variables/Dependencies"
    Private ReadOnly _goable As IGoable

    Private _travelTime As Double
    Private _timeRemaining As Double

    Private ReadOnly _stopWatch As Stopwatch
#End Region

#Region "Constructors/Destructors"
    Public Sub New(goable As IGoable)
        _goable = goable

        'listen to events we care about
        AddHandler _goable.PropertyChanged, AddressOf GoablePropertyChanged

        _stopWatch = New Stopwatch()
    End Sub
#End Region

#Region "Information Exchange Interface"
    Public Property TimeRemaining As Double
        Get
            Return _timeRemaining
        End Get
        Private Set
            ' Changes under a millisecond are dropped, so frequent polling raises no needless
            ' notifications.
            If Math.Abs(_timeRemaining - Value) < 0.001 Then Return
            _timeRemaining = Value
            NotifyPropertyChanged("TimeRemaining")
        End Set
    End Property
#End Region


#Region "Inter-Object Interface"
    ''' <summary>
    ''' Updates the properties of this stopwatch.
    ''' Should be called periodically in order to aquire smooth timing information
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub UpdateCountdown()
        ' With 12 s of travel and 4500 ms elapsed this gives 7.5; the later checks run afterwards,
        ' so the last matching state wins.
        If _goable.State.IsRunning Then TimeRemaining = _travelTime - _stopWatch.ElapsedMilliseconds / 1000
        If _goable.State.IsIdle Then TimeRemaining = _goable.TotalTime
        If _goable.State.IsFaulted Then TimeRemaining = 0
        If _goable.State.IsLoaded Or _goable.State.IsPartiallyLoaded Then TimeRemaining = _travelTime
        If _goable.State.IsComplete Then TimeRemaining = 0
        If _goable.State.IsInactive Then TimeRemaining = 0
    End Sub
#End Region

#Region "Event Handlers"
    Private Sub GoablePropertyChanged(sender As Object, e As System.ComponentModel.PropertyChangedEventArgs)
        If e.PropertyName <> "State" Then Return
        If _goable.State.IsRunning Then
            ' Timing restarts from zero on each run, against the time measured from the current
            ' position rather than the full total.
            _stopWatch.Restart()
            _travelTime = _goable.GetTotalTimeFromCurrentPosition()
        ElseIf _stopWatch.IsRunning Then
            _stopWatch.Stop()
        End If

        ' Idle and loaded states reset travel to the full TotalTime.
        If _goable.State.IsIdle Then _travelTime = _goable.TotalTime
        If _goable.State.IsLoaded Then _travelTime = _goable.TotalTime
    End Sub
#End Region

End Class
