' Presents a QuickCueManager as text fields, help ranges and a status message for a WPF quick-cue
' panel, along with load, unload, run and soft-stop commands built around that manager. The
' CueManager setter controls the manager's lifetime. Replacing the manager detaches the old one's
' change handler and ends its quick cue before the new manager is wired in. Change notifications
' from the manager are then turned into this view model's property names, so the position, speed
' and acceleration fields, help texts and message refresh when the manager changes.
Imports Zenletix.SpikemarkCore
Imports ZENLETIX.Logging
Imports System.ComponentModel
Imports System.Windows.Input
Imports System.Text

Namespace ViewModels
Public Class QuickCueViewModel
    Inherits Zenletix.SpikemarkWPF.ViewModels.BaseViewModel

    Public Sub New(ByVal manager As QuickCueManager, ByVal playbackManager As IPlaybackManager)
        MyBase.New(False)

        ' Assigning through the property rather than the field attaches the change handler. This
        ' must happen before the commands below are built from CueManager.
        Me.CueManager = manager

        ' Sets the backing field of the read-only auto-property PlaybackManager.
        Me._PlaybackManager = playbackManager

        Me._LoadQuickCueCmd = New Commands.QuickCueCommands.LoadQuickCueCommand(Me.CueManager, playbackManager)

        Me._UnloadQuickCueCmd = New Commands.QuickCueCommands.UnloadQuickCueCommand(Me.CueManager)

        Me._RunQuickCueCmd = New Commands.QuickCueCommands.RunQuickCueCommand(Me.CueManager)

        Me._SoftStopQuickCueCmd = New Commands.QuickCueCommands.SoftStopQuickCue(Me.CueManager)

        ' Defaults to the first playback, or to Nothing when there are no playbacks.
        Me.SelectedPlayback = playbackManager.Playbacks.FirstOrDefault
    End Sub

    Private _manager As QuickCueManager



    Public Property CueManager() As QuickCueManager
        Get
            Return _manager
        End Get
        Set(ByVal value As QuickCueManager)
            ' Assigning the same instance again does nothing, so EndQuickCue is not called on a
            ' manager that stays current.
            If value IsNot _manager Then
                ' Register or unregister from property changed

                If _manager IsNot Nothing Then
                    RemoveHandler CType(_manager, BaseComponent).PropertyChanged, AddressOf HandleManagerPropertyChanged
                End If

                If _manager IsNot Nothing Then
                    ' The outgoing manager's quick cue is ended before the swap, once its handler
                    ' has been removed.
                    _manager.EndQuickCue()
                End If

                _manager = value

                If _manager IsNot Nothing Then
                    AddHandler CType(_manager, BaseComponent).PropertyChanged, AddressOf HandleManagerPropertyChanged
                End If

                NotifyPropertyChanged("CueManager")
            End If
        End Set
    End Property


    Public ReadOnly Property LoadQuickCueCmd As ICommand


    Public ReadOnly Property UnloadQuickCueCmd As ICommand


    Public ReadOnly Property RunQuickCueCmd As ICommand


    Public ReadOnly Property SoftStopQuickCueCmd As ICommand


    ''' <summary>
    ''' Gets the PlaybackManager
    ''' </summary>
    Public ReadOnly Property PlaybackManager As IPlaybackManager

    Private _selectedPlayback As Playback = Nothing

    Public Property SelectedPlayback As Playback
        Get
            Return _selectedPlayback
        End Get
        Set(value As Playback)
            If value IsNot _selectedPlayback Then
                _selectedPlayback = value
                NotifyPropertyChanged("SelectedPlayback")
            End If
        End Set
    End Property

    ReadOnly Property PositionHelpText() As String
        Get
            If CueManager Is Nothing Then Return ""
            ' Shows the manager's allowed position range. It returns an empty string when there is
            ' no manager, as the other getters do.
            Return String.Format("{0} units : {1} units", CueManager.MinAllowablePosition, CueManager.MaxAllowablePosition)
        End Get
    End Property

    Property Position() As String
        Get
            If CueManager Is Nothing Then Return ""

            ' Shows one or two decimals with grouping, so 1234.5 shows as "1,234.5" and 12 as
            ' "12.0".
            Return String.Format("{0:###,###,##0.0#}", CueManager.Position)
        End Get
        Set(ByVal value As String)
            Dim newPosition As Double
            ' Falls back to the equation solver when plain parsing fails, and gives up on NaN.
            If Not Double.TryParse(value, newPosition) Then
                ' If we failed the solve then just bail
                newPosition = EquationSolver.EquationSolver.Solve(value)
                If Double.IsNaN(newPosition) Then Return
            End If

            ' Writes only when Doubles.AreEqual finds the new value outside a 0.001 tolerance of
            ' the current one, so re-entering the same number leaves the manager untouched.
            If Not Doubles.AreEqual(CueManager.Position, newPosition, 0.001) Then
                CueManager.Position = newPosition
            End If
        End Set
    End Property

    ReadOnly Property SpeedHelpText() As String
        Get
            If CueManager Is Nothing Then Return ""
            Return String.Format("0 units/s : {0} units/s", CueManager.MaxAllowableSpeed)
        End Get
    End Property

    Property Speed() As String
        Get
            If CueManager Is Nothing Then Return ""

            Return String.Format("{0:##0.0}", CueManager.Speed)
        End Get
        Set(ByVal value As String)
            Dim newSpeed As Double
            ' Only plain numbers are accepted, with no expression fallback; text that fails to
            ' parse is dropped.
            If Double.TryParse(value, newSpeed) Then
                If Not Doubles.AreEqual(CueManager.Speed, newSpeed, 0.001) Then
                    CueManager.Speed = newSpeed
                End If
            End If
        End Set

    End Property

    ReadOnly Property AccelerationHelpText() As String
        Get
            If CueManager Is Nothing Then Return ""
            Return String.Format("0 units/s² : {0} units/s²", CueManager.MaxAllowableSpeed)
        End Get
    End Property

    Property Acceleration() As String
        Get
            If CueManager Is Nothing Then Return ""

            Return String.Format("{0:##0.0}", CueManager.Acceleration)
        End Get
        Set(ByVal value As String)
            Dim accel As Double
            ' Uses the same rule as Speed: plain numbers only, written only when they differ
            ' beyond 0.001.
            If Double.TryParse(value, accel) Then
                If Not Doubles.AreEqual(CueManager.Acceleration, accel, 0.001) Then
                    CueManager.Acceleration = accel
                End If
            End If
        End Set
    End Property

    ReadOnly Property QuickCueEnabled() As Boolean
        Get
            Return CueManager.IsEnabled
        End Get
    End Property

    Public ReadOnly Property Message As String
        Get
            ' Builds the text from counts of ungrouped motors, whole groups and partial groups,
            ' leaving out any category whose count is zero. For example, 2 ungrouped motors, 1
            ' group and 0 partials give "Moving 2 Motors 1 Group ". The text is also logged at
            ' trace level each time the getter runs.
            If Not QuickCueEnabled Then
                Return "Select Motors To Move"
            Else
                Dim motorBuilder As StringBuilder = New StringBuilder()
                motorBuilder.Append("Moving ")
                If (CueManager.Stagehands.UngroupedMotors.Count > 0) Then
                    motorBuilder.Append(String.Format("{0} ", CueManager.Stagehands.UngroupedMotors.Count))
                    If (CueManager.Stagehands.UngroupedMotors.Count > 1) Then
                        motorBuilder.Append("Motors ")
                    Else
                        motorBuilder.Append("Motor ")
                    End If
                End If

                If (CueManager.Stagehands.Groups.Count > 0) Then
                    motorBuilder.Append(String.Format("{0} ", CueManager.Stagehands.Groups.Count))
                    If (CueManager.Stagehands.Groups.Count > 1) Then
                        motorBuilder.Append("Groups ")
                    Else
                        motorBuilder.Append("Group ")
                    End If
                End If

                If (CueManager.Stagehands.PartialGroups.Count > 0) Then
                    motorBuilder.Append(String.Format("{0} Partials", CueManager.Stagehands.PartialGroups.Count))
                End If
                ActivityLog.LogTrace(Me, motorBuilder.ToString())
                Return motorBuilder.ToString()
            End If

        End Get
    End Property

#Region "EventHandlers"

    ''' <summary>
    ''' Maps manager property names onto the view-model properties that read them.
    ''' </summary>
    Private Sub HandleManagerPropertyChanged(ByVal sender As Object, ByVal e As PropertyChangedEventArgs)
        If e.PropertyName = "Position" Then
            NotifyPropertyChanged("Position")
        End If

        If e.PropertyName = "Speed" Then
            NotifyPropertyChanged("Speed")
        End If

        If e.PropertyName = "Acceleration" Then
            NotifyPropertyChanged("Acceleration")
        End If

        If e.PropertyName = "MaxAllowablePosition" Then
            NotifyPropertyChanged("PositionHelpText")
        End If

        If e.PropertyName = "MinAllowablePosition" Then
            NotifyPropertyChanged("PositionHelpText")
        End If

        ' MaxAllowableSpeed is read by both SpeedHelpText and AccelerationHelpText, so both are
        ' refreshed.
        If e.PropertyName = "MaxAllowableSpeed" Then
            NotifyPropertyChanged("SpeedHelpText")
        End If

        If e.PropertyName = "MaxAllowableSpeed" Then
            NotifyPropertyChanged("AccelerationHelpText")
        End If

        ' Message depends on QuickCueEnabled, so it is refreshed together with it.
        If e.PropertyName = "IsEnabled" Then
            NotifyPropertyChanged("QuickCueEnabled")
            NotifyPropertyChanged("Message")
        End If
    End Sub

#End Region

End Class
End Namespace
