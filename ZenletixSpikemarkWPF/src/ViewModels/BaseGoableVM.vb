' Wraps a BaseGoable as a WPF view model that turns its state and timing into bindable brushes,
' time labels and an animated progress background. The constructor subscribes to the goable's
' PropertyChanged event. Through the Executor property it also subscribes to the PropertyChanged
' event of the object that GetExecutorOfType(Of BaseTrigger) returns.
' HandleBackingGoablePropertyChanged then re-raises the matching view-model notifications and
' drives UpdateBackground and HandleRemainingTimeChanged. The background is one four-stop
' LinearGradientBrush: CreateGradientBrush builds it, ChangeBackgroundColor recolors it, and
' StartAnimatedBackground sweeps it with a Storyboard against the main window, so both depend on
' CreateGradientBrush having run first. Shared getters lazily cache brushes from application
' resources, and Dispose undoes the subscriptions, the storyboard and the name registrations.
Imports System.ComponentModel
Imports System.Windows.Controls.Primitives
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Windows.Media.Animation
Imports Zenletix.SpikemarkCore
Imports Zenletix.SpikemarkCore.GoableStates
Imports Zenletix.SpikemarkCore.Movements
Imports Zenletix.SpikemarkCore.Triggers
Imports Zenletix.SpikemarkWPF.Commands.CueCommands
Imports Zenletix.SpikemarkWPF.ViewModels.Movements
Imports Zenletix.SpikemarkWPF.ViewModels.Stagehands
Imports System.Windows

Namespace ViewModels
    ''' <summary>
    ''' Base view model for every goable item. Derived view models override the
    ''' IAddableToSequenceStep members, the editor factory and the type flags; the base versions
    ''' refuse the operation.
    ''' </summary>
    Public Class BaseGoableVM
        Inherits BaseViewModel
        Implements IAddableToSequenceStep, IDisposable

#Region "Members"

        ''' <summary>
        ''' Fallback brushes returned by the shared getters when Application.Current is Nothing.
        ''' Each is created once per process and shared by every instance.
        ''' </summary>
        Public Shared ReadOnly DefaultNotEditingBackgroundBrush As New SolidColorBrush(CType(ColorConverter.ConvertFromString("#373434"), Color))
        Public Shared ReadOnly DefaultDisarmedBackgroundBrush As New SolidColorBrush(CType(ColorConverter.ConvertFromString("#373434"), Color))
        Public Shared ReadOnly DefaultArmedBackgroundBrush As New SolidColorBrush(CType(ColorConverter.ConvertFromString("#81830000"), Color))
        Public Shared ReadOnly DefaultActiveBackgroundBrush As New SolidColorBrush(CType(ColorConverter.ConvertFromString("#2C7C2C"), Color))
        Public Shared ReadOnly DefaultFinishedBackgroundBrush As New SolidColorBrush(CType(ColorConverter.ConvertFromString("#EAD534"), Color))
        Public Shared ReadOnly DefaultAbortedBackgroundBrush As New SolidColorBrush(CType(ColorConverter.ConvertFromString("#FF0000"), Color))
        Public Shared ReadOnly DefaultPartiallyArmedBackgroundBrush As New SolidColorBrush(CType(ColorConverter.ConvertFromString("#FF0000"), Color))
        Public Shared ReadOnly DefaultNotEditingForegroundBrush As New SolidColorBrush(CType(ColorConverter.ConvertFromString("#e8e8e8"), Color))
        Public Shared ReadOnly DefaultDisarmedForegroundBrush As New SolidColorBrush(CType(ColorConverter.ConvertFromString("#e8e8e8"), Color))
        Public Shared ReadOnly DefaultArmedForegroundBrush As New SolidColorBrush(Colors.White)
        Public Shared ReadOnly DefaultActiveForegroundBrush As New SolidColorBrush(Colors.White)
        Public Shared ReadOnly DefaultFinishedForegroundBrush As New SolidColorBrush(Colors.White)
        Public Shared ReadOnly DefaultAbortedForegroundBrush As New SolidColorBrush(Colors.Black)
        Public Shared ReadOnly DefaultPartiallyArmedForegroundBrush As New SolidColorBrush(Colors.White)
        Public Shared ReadOnly DefaultSequenceStepBackgroundBrush As New SolidColorBrush(CType(ColorConverter.ConvertFromString("#BF5300"), Color))
        Public Shared ReadOnly DefaultSequenceStepLegendBrush As New SolidColorBrush(CType(ColorConverter.ConvertFromString("#FF9646"), Color))
        Public Shared ReadOnly DefaultSequenceStepForegroundBrush As New SolidColorBrush(Colors.White)
        Public Shared ReadOnly DefaultHoverBrush As New SolidColorBrush(CType(ColorConverter.ConvertFromString("#357EC7"), Color))
        Public Shared ReadOnly DefaultSelectedBrush As New SolidColorBrush(Colors.White)
        Public Shared ReadOnly DefaultStagehandBorderBrush As New SolidColorBrush(Colors.Gray)

        ''' <summary>
        ''' Per-key caches for the shared getters below. Each is filled from
        ''' Application.Current.FindResource on first access and then returned for the rest of the
        ''' process, so replacing the resource afterwards does not change what the getter returns.
        ''' </summary>
        Private Shared _notEditingBackgroundBrush As SolidColorBrush
        Private Shared _disarmedBackgroundBrush As SolidColorBrush
        Private Shared _armedBackgroundBrush As SolidColorBrush
        Private Shared _activeBackgroundBrush As SolidColorBrush
        Private Shared _finishedBackgroundBrush As SolidColorBrush
        Private Shared _abortedBackgroundBrush As SolidColorBrush
        Private Shared _partiallyArmedBackgroundBrush As SolidColorBrush

        Private Shared _notEditingForegroundBrush As SolidColorBrush
        Private Shared _disarmedForegroundBrush As SolidColorBrush
        Private Shared _armedForegroundBrush As SolidColorBrush
        Private Shared _goingForegroundBrush As SolidColorBrush
        Private Shared _finishedForegroundBrush As SolidColorBrush
        Private Shared _abortedForegroundBrush As SolidColorBrush
        Private Shared _partiallyArmedForegroundBrush As SolidColorBrush

        Private Shared _hoverBrush As SolidColorBrush

        ''' <summary>
        ''' Per-instance colors read from application resources in the constructor. They color the
        ''' gradient stops, while the shared brushes color the solid state bindings. Without an
        ''' Application they keep their default Color value.
        ''' </summary>
        Private _notEditingBackgroundColor As Color
        Private _disarmedBackgroundColor As Color
        Private _armedBackgroundColor As Color
        Private _activeBackgroundColor As Color
        Private _finishedBackgroundColor As Color
        Private _abortedBackgroundColor As Color
        Private _partiallyArmedBackgroundColor As Color

        Private _BackingGoable As BaseGoable
        Private _EditMovementCmd As ICommand
        Private _IsEditing As Boolean
        Private _IsFirstNonTriggerSequenceStepChild As Boolean
        Private _IsLastNonTriggerSequenceStepChild As Boolean

        ''' <summary>
        ''' Type flags exposed through overridable read-only properties; here they start False, and
        ''' derived view models report their own kind by overriding those properties.
        ''' </summary>
        Private _IsMovementVM As Boolean = False
        Private _IsTriggerVM As Boolean = False
        Private _IsActionVM As Boolean = False
        Private _IsSequenceStepChildVM As Boolean = False

        ''' <summary>
        ''' Stored exactly as passed; the single-argument constructor leaves both Nothing, so
        ''' consumers must allow for that.
        ''' </summary>
        Public ReadOnly StagehandVMSource As IList(Of StagehandVM)
        Public ReadOnly PlaybackManager As IPlaybackManager

        ''' <summary>
        ''' Both are set to the disarmed color in the constructor and exposed read-only through
        ''' StartingBackgroundColor and EndingBackgroundColor.
        ''' </summary>
        Private _startingBackgroundColor As Color
        Private _endingBackgroundColor As Color
        ''' <summary>
        ''' Offsets published through properties that raise change notifications when set; they
        ''' start at 0 and 0.01.
        ''' </summary>
        Private _startingBackgroundOffset As Double = 0.0
        Private _endingBackgroundOffset As Double = 0.01

        ''' <summary>
        ''' Holds the gradient brush once CreateGradientBrush has run; until then it is Nothing.
        ''' </summary>
        Private _MoveBackgroundBrush As Brush

        ''' <summary>
        ''' Four-stop gradient: _stop1 and _stop2 carry the starting color, _stop3 and _stop4 the
        ''' ending color. Only _stop2 and _stop3 move, and their random names let the storyboard
        ''' find them in the main window's name scope.
        ''' </summary>
        Private _gradientBrush As LinearGradientBrush
        Private _backgroundAnimation As Storyboard
        Private _stop1 As GradientStop
        Private _stop2 As GradientStop
        Private _stop3 As GradientStop
        Private _stop4 As GradientStop
        Private _stop2Name As String
        Private _stop3Name As String
        ''' <summary>
        ''' _offsetAnimation1 drives _stop2 and _offsetAnimation2 drives _stop3, both from 0 to 1
        ''' over the same duration. The two stops therefore travel together and keep a hard edge
        ''' between the starting and ending colors.
        ''' </summary>
        Private _offsetAnimation1 As DoubleAnimation
        Private _offsetAnimation2 As DoubleAnimation
        ''' <summary>
        ''' Remaining time seen when the sweep last started. HandleRemainingTimeChanged only
        ''' restarts the sweep while this is not above zero.
        ''' </summary>
        Private _cachedTimeRemaining As Double = 0.0

#End Region
#Region "Constructors"

        ''' <summary>
        ''' Order matters here: the event handler and executor are hooked first, then the state
        ''' colors are read, and only then is the gradient built from them.
        ''' </summary>
        Public Sub New(backingGoable As BaseGoable, stagehandSource As IList(Of StagehandVM), playbackManager As IPlaybackManager, Optional isReadOnly As Boolean = False)
            MyBase.New(isReadOnly)
            _BackingGoable = backingGoable
            StagehandVMSource = stagehandSource
            Me.PlaybackManager = playbackManager

            CopyCmd = New CopyGoableCommand()

            DragEnterCmd = New GoableDragDropCommand(AddressOf OnDragEnter)
            DragLeaveCmd = New GoableDragDropCommand(AddressOf OnDragLeave)
            DropCmd = New GoableDragDropCommand(AddressOf OnDrop)

            ' The command receives the read-only flag held by the base class after MyBase.New has
            ' run.
            _EditMovementCmd = New EditMovementOrTriggerCommand(_isReadOnly)

            ' A Nothing goable skips all subscriptions. The state-based properties below
            ' dereference _BackingGoable, so they need a non-null goable before anything reads
            ' them.
            If backingGoable IsNot Nothing Then

                AddHandler backingGoable.PropertyChanged, AddressOf HandleBackingGoablePropertyChanged
                ' Assigning through the Executor property, not the field, attaches
                ' HandleExecutorPropertyChanged to the returned object when it is not Nothing.
                Executor = backingGoable.GetExecutorOfType(Of BaseTrigger)(backingGoable.Executor)

            End If

            ' FindResource throws when a key is missing, and each result is implicitly converted
            ' to Color, so every key must resolve to a Color resource whenever an Application
            ' exists.
            If Application.Current IsNot Nothing Then
                _notEditingBackgroundColor = Application.Current.FindResource("NotEditingBackgroundColor")
                _disarmedBackgroundColor = Application.Current.FindResource("IsIdleBackgroundColor")
                _armedBackgroundColor = Application.Current.FindResource("IsLoadedBackgroundColor")
                _activeBackgroundColor = Application.Current.FindResource("IsRunningStartingBackgroundColor")
                _finishedBackgroundColor = Application.Current.FindResource("IsCompletedBackgroundColor")
                _abortedBackgroundColor = Application.Current.FindResource("IsFaultedBackgroundColor")
                _partiallyArmedBackgroundColor = Application.Current.FindResource("IsPartiallyLoadedStartingBackgroundColor")
            End If

            ' Both edge colors begin as disarmed, matching the color CreateGradientBrush gives all
            ' four stops.
            _startingBackgroundColor = _disarmedBackgroundColor
            _endingBackgroundColor = _disarmedBackgroundColor

            ' Built last so the four stops take the disarmed color that was just read.
            CreateGradientBrush()

        End Sub

        ''' <summary>
        ''' Convenience overload with no stagehand source, no playback manager and the default
        ''' isReadOnly of False.
        ''' </summary>
        Public Sub New(backingGoable As BaseGoable)
            Me.New(backingGoable, Nothing, Nothing)
        End Sub

#End Region
#Region "Properties"

        Public ReadOnly Property BackingGoable As BaseGoable
            Get
                Return _BackingGoable
            End Get
        End Property

        Public Overridable ReadOnly Property EditMovementCmd As ICommand
            Get
                Return _EditMovementCmd
            End Get
        End Property


        ''' <summary>
        ''' Checks run in a fixed order and the first match wins. For example, a state reporting
        ''' both IsRunning and IsInactive gets ActiveForegroundBrush, because IsRunning is tested
        ''' first. A state matching none of the checks falls through to the disarmed brush.
        ''' </summary>
        Public Overridable ReadOnly Property ForegroundBrush As Brush
            Get
                If _BackingGoable.State.IsIdle Then
                    Return DisarmedForegroundBrush
                ElseIf _BackingGoable.State.IsPartiallyLoaded Then
                    Return PartiallyArmedForegroundBrush
                ElseIf _BackingGoable.State.IsLoaded Then
                    Return ArmedForegroundBrush
                ElseIf _BackingGoable.State.IsComplete Then
                    Return FinishedForegroundBrush
                ElseIf _BackingGoable.State.IsFaulted Then
                    Return AbortedForegroundBrush
                ElseIf _BackingGoable.State.IsRunning Then
                    Return ActiveForegroundBrush
                ElseIf _BackingGoable.State.IsInactive Then
                    Return DisarmedForegroundBrush
                End If

                Return DisarmedForegroundBrush
            End Get
        End Property


        ''' <summary>
        ''' The setter raises no change notification, so bindings only refresh if something else
        ''' raises "IsEditing".
        ''' </summary>
        Public Overridable Property IsEditing As Boolean
            Get
                Return _IsEditing
            End Get
            Set(ByVal value As Boolean)
                _IsEditing = value
            End Set
        End Property

        ''' <summary>
        ''' Set by whoever arranges a sequence step's children. Like IsEditing, it raises no change
        ''' notification.
        ''' </summary>
        Public Overridable Property IsFirstNonTriggerSequenceStepChild As Boolean
            Get
                Return _IsFirstNonTriggerSequenceStepChild
            End Get
            Set(value As Boolean)
                _IsFirstNonTriggerSequenceStepChild = value
            End Set
        End Property

        Public Overridable Property IsLastNonTriggerSequenceStepChild As Boolean
            Get
                Return _IsLastNonTriggerSequenceStepChild
            End Get
            Set(value As Boolean)
                _IsLastNonTriggerSequenceStepChild = value
            End Set
        End Property

        ''' <summary>
        ''' Reports the type flag; the base value is False unless a derived class overrides the
        ''' property.
        ''' </summary>
        Public Overridable ReadOnly Property IsMovementVM As Boolean
            Get
                Return _IsMovementVM
            End Get
        End Property

        Public Overridable ReadOnly Property IsTriggerVM As Boolean
            Get
                Return _IsTriggerVM
            End Get
        End Property

        Public Overridable ReadOnly Property IsActionVM As Boolean
            Get
                Return _IsActionVM
            End Get
        End Property

        Public Overridable ReadOnly Property IsSequenceStepChildVM As Boolean
            Get
                Return _IsSequenceStepChildVM
            End Get
        End Property

        ''' <summary>
        ''' Reads straight through to the goable. HandleBackingGoablePropertyChanged raises "State"
        ''' whenever the goable does.
        ''' </summary>
        Public Overridable ReadOnly Property State As BaseGoableState
            Get
                Return BackingGoable.State
            End Get
        End Property

        ''' <summary>
        ''' Same first-match order as ForegroundBrush, using the shared background brushes. Idle and
        ''' Inactive both map to the disarmed brush.
        ''' </summary>
        Public Overridable ReadOnly Property StateBackgroundColor As SolidColorBrush
            Get
                If _BackingGoable.State.IsIdle Then
                    Return DisarmedBackgroundBrush
                ElseIf _BackingGoable.State.IsPartiallyLoaded Then
                    Return PartiallyArmedBackgroundBrush
                ElseIf _BackingGoable.State.IsLoaded Then
                    Return ArmedBackgroundBrush
                ElseIf _BackingGoable.State.IsComplete Then
                    Return FinishedBackgroundBrush
                ElseIf _BackingGoable.State.IsFaulted Then
                    Return AbortedBackgroundBrush
                ElseIf _BackingGoable.State.IsRunning Then
                    Return ActiveBackgroundBrush
                ElseIf _BackingGoable.State.IsInactive Then
                    Return DisarmedBackgroundBrush
                End If

                Return DisarmedBackgroundBrush
            End Get
        End Property

        ''' <summary>
        ''' Matches StateBackgroundColor except in the idle case, which returns Transparent so idle
        ''' items draw no visible border.
        ''' </summary>
        Public Overridable ReadOnly Property StateBorderColor As SolidColorBrush
            Get
                If _BackingGoable.State.IsIdle Then
                    Return Brushes.Transparent
                ElseIf _BackingGoable.State.IsPartiallyLoaded Then
                    Return PartiallyArmedBackgroundBrush
                ElseIf _BackingGoable.State.IsLoaded Then
                    Return ArmedBackgroundBrush
                ElseIf _BackingGoable.State.IsComplete Then
                    Return FinishedBackgroundBrush
                ElseIf _BackingGoable.State.IsFaulted Then
                    Return AbortedBackgroundBrush
                ElseIf _BackingGoable.State.IsRunning Then
                    Return ActiveBackgroundBrush
                ElseIf _BackingGoable.State.IsInactive Then
                    Return DisarmedBackgroundBrush
                End If

                Return DisarmedBackgroundBrush
            End Get
        End Property

        ''' <summary>
        ''' Same mapping and order as ForegroundBrush.
        ''' </summary>
        Public Overridable ReadOnly Property StateForegroundColor As SolidColorBrush
            Get
                If _BackingGoable.State.IsIdle Then
                    Return DisarmedForegroundBrush
                ElseIf _BackingGoable.State.IsPartiallyLoaded Then
                    Return PartiallyArmedForegroundBrush
                ElseIf _BackingGoable.State.IsLoaded Then
                    Return ArmedForegroundBrush
                ElseIf _BackingGoable.State.IsComplete Then
                    Return FinishedForegroundBrush
                ElseIf _BackingGoable.State.IsFaulted Then
                    Return AbortedForegroundBrush
                ElseIf _BackingGoable.State.IsRunning Then
                    Return ActiveForegroundBrush
                ElseIf _BackingGoable.State.IsInactive Then
                    Return DisarmedForegroundBrush
                End If

                Return DisarmedForegroundBrush
            End Get
        End Property

        Public Overridable ReadOnly Property TimeRemaining As Double
            Get
                Return _BackingGoable.TimeRemaining
            End Get
        End Property

        ''' <summary>
        ''' Formats with one decimal place in the current culture and appends "s"; for example,
        ''' 3.14159 becomes "3.1s".
        ''' </summary>
        Public Overridable ReadOnly Property TimeRemainingLabel As String
            Get
                Return $"{TimeRemaining.ToString("F1")}s"
            End Get
        End Property

        ''' <summary>
        ''' The setter writes through to the goable. The view model raises "TotalTime" and
        ''' "TotalTimeLabel" only when the goable reports its own "TotalTime" change.
        ''' </summary>
        Public Overridable Property TotalTime As Double
            Get
                Return _BackingGoable.TotalTime
            End Get
            Set(value As Double)
                _BackingGoable.TotalTime = value
            End Set
        End Property
        Public Overridable ReadOnly Property TotalTimeLabel As String
            Get
                Return $"{TotalTime.ToString("F1")}s"
            End Get
        End Property

        Public ReadOnly Property StartingBackgroundColor As Color
            Get
                Return _startingBackgroundColor
            End Get
        End Property

        Public ReadOnly Property EndingBackgroundColor As Color
            Get
                Return _endingBackgroundColor
            End Get
        End Property

        ''' <summary>
        ''' Unlike most settable properties here, these raise their own change notification.
        ''' </summary>
        Public Overridable Property StartingBackgroundOffset As Double
            Get
                Return _startingBackgroundOffset
            End Get
            Set(value As Double)
                _startingBackgroundOffset = value
                NotifyPropertyChanged("StartingBackgroundOffset")
            End Set
        End Property

        Public Overridable Property EndingBackgroundOffset As Double
            Get
                Return _endingBackgroundOffset
            End Get
            Set(value As Double)
                _endingBackgroundOffset = value
                NotifyPropertyChanged("EndingBackgroundOffset")
            End Set
        End Property

        ''' <summary>
        ''' The setter raises nothing; CreateGradientBrush and ChangeBackgroundColor raise
        ''' "MoveBackgroundBrush" themselves after changing the brush.
        ''' </summary>
        Public Property MoveBackgroundBrush As Brush
            Get
                Return _MoveBackgroundBrush
            End Get

            Set(value As Brush)
                _MoveBackgroundBrush = value
            End Set
        End Property

#End Region
#Region "State Manipulation"

        ''' <summary>
        ''' The checks are independent Ifs, not ElseIf, so if several state flags are true, each
        ''' matching branch runs and the last one sets the final colors. A state that is only
        ''' Inactive matches none of them, and the gradient keeps its previous colors.
        ''' </summary>
        Public Overridable Sub UpdateBackground()
            If BackingGoable.State.IsLoaded Then
                ChangeBackgroundColor(_armedBackgroundColor, _armedBackgroundColor)
            End If

            ' The sweep length is the goable's TotalTime. For example, a TotalTime of 12 moves the
            ' edge across the whole brush in 12 seconds.
            If BackingGoable.State.IsRunning Then
                StartAnimatedBackground(BackingGoable.TotalTime)
            End If

            If BackingGoable.State.IsComplete Then
                ChangeBackgroundColor(_finishedBackgroundColor, _finishedBackgroundColor)
            End If

            If BackingGoable.State.IsFaulted Then
                ChangeBackgroundColor(_abortedBackgroundColor, _abortedBackgroundColor)
            End If

            If BackingGoable.State.IsPartiallyLoaded Then
                ChangeBackgroundColor(_partiallyArmedBackgroundColor, _partiallyArmedBackgroundColor)
            End If

            If BackingGoable.State.IsIdle Then
                ChangeBackgroundColor(_disarmedBackgroundColor, _disarmedBackgroundColor)
            End If
        End Sub

        ''' <summary>
        ''' Builds the gradient brush, its four stops and the storyboard. It runs on the dispatcher
        ''' because these objects are WPF objects. The constructor calls it once, and calling it
        ''' again replaces every stop, name and animation.
        ''' </summary>
        Public Sub CreateGradientBrush()
            ' Invoke is synchronous, so every field is assigned by the time the method returns.
            GetADispatcher().Invoke(Sub()
                                        _backgroundAnimation = New Storyboard
                                        _gradientBrush = New LinearGradientBrush()
                                        ' With stops at 0, 0, 1 and 1 in a single color, the brush
                                        ' initially looks solid.
                                        _stop1 = New GradientStop(_disarmedBackgroundColor, 0.0)
                                        _stop2 = New GradientStop(_disarmedBackgroundColor, 0.0)
                                        _stop3 = New GradientStop(_disarmedBackgroundColor, 1.0)
                                        _stop4 = New GradientStop(_disarmedBackgroundColor, 1.0)

                                        ' Each name is "s" plus a GUID with its hyphens removed.
                                        ' This gives a name that is valid in a name scope and
                                        ' unique to this instance, so many view models can share
                                        ' the main window's name scope.
                                        _stop2Name = "s" & Replace(Guid.NewGuid().ToString(), "-", "")
                                        _stop3Name = "s" & Replace(Guid.NewGuid().ToString(), "-", "")

                                        ' Without an Application no names are registered.
                                        ' StartAnimatedBackground then also skips Begin, so the
                                        ' storyboard never has to resolve them.
                                        If Application.Current IsNot Nothing Then
                                            Application.Current.MainWindow.RegisterName(_stop2Name, _stop2)
                                            Application.Current.MainWindow.RegisterName(_stop3Name, _stop3)
                                        End If

                                        _gradientBrush.GradientStops.Add(_stop1)
                                        _gradientBrush.GradientStops.Add(_stop2)
                                        _gradientBrush.GradientStops.Add(_stop3)
                                        _gradientBrush.GradientStops.Add(_stop4)

                                        ' The zero durations are placeholders;
                                        ' StartAnimatedBackground replaces them before each Begin.
                                        _offsetAnimation1 = New DoubleAnimation
                                        _offsetAnimation1.From = 0.0
                                        _offsetAnimation1.To = 1.0
                                        _offsetAnimation1.Duration = TimeSpan.FromSeconds(0.0)
                                        Storyboard.SetTargetName(_offsetAnimation1, _stop2Name)
                                        Storyboard.SetTargetProperty(_offsetAnimation1, New PropertyPath(GradientStop.OffsetProperty))

                                        _offsetAnimation2 = New DoubleAnimation
                                        _offsetAnimation2.From = 0.0
                                        _offsetAnimation2.To = 1.0
                                        _offsetAnimation2.Duration = TimeSpan.FromSeconds(0.0)
                                        Storyboard.SetTargetName(_offsetAnimation2, _stop3Name)
                                        Storyboard.SetTargetProperty(_offsetAnimation2, New PropertyPath(GradientStop.OffsetProperty))

                                        _backgroundAnimation.Children.Add(_offsetAnimation1)
                                        _backgroundAnimation.Children.Add(_offsetAnimation2)

                                        ' Bindings to MoveBackgroundBrush get the new brush
                                        ' through this notification, because the property setter
                                        ' raises none.
                                        MoveBackgroundBrush = _gradientBrush
                                        NotifyPropertyChanged("MoveBackgroundBrush")
                                    End Sub)
        End Sub

        ''' <summary>
        ''' Colors the leading side with the active color and the trailing side with the disarmed
        ''' color, then sweeps the edge from left to right over runTime seconds.
        ''' </summary>
        Public Sub StartAnimatedBackground(runTime As Double)
            GetADispatcher().Invoke(Sub()
                                        ' Sets _stop1 and _stop2 to the active color and _stop3
                                        ' and _stop4 to the disarmed color. Everything left of the
                                        ' moving edge shows as active.
                                        ChangeBackgroundColor(_activeBackgroundColor, _disarmedBackgroundColor)
                                        ' This clamped copy only sets the duration of the local
                                        ' animation. The cache is overwritten from the goable
                                        ' again further down.
                                        _cachedTimeRemaining = BackingGoable.TimeRemaining
                                        If _cachedTimeRemaining < 0.0 Then
                                            _cachedTimeRemaining = 0.0
                                        End If

                                        Dim offsetAnimation As DoubleAnimation
                                        offsetAnimation = New DoubleAnimation
                                        offsetAnimation.From = 0.0
                                        offsetAnimation.To = 1.0
                                        offsetAnimation.Duration = TimeSpan.FromSeconds(_cachedTimeRemaining)
                                        Storyboard.SetTargetName(offsetAnimation, _stop2Name)
                                        Storyboard.SetTargetProperty(offsetAnimation, New PropertyPath(GradientStop.OffsetProperty))

                                        ' The cache ends up holding the goable's unclamped
                                        ' TimeRemaining at the moment the sweep starts;
                                        ' HandleRemainingTimeChanged reads it.
                                        _cachedTimeRemaining = BackingGoable.TimeRemaining

                                        ' A negative runTime is treated as zero, and the next
                                        ' check turns zero into a default length.
                                        If runTime < 0.0 Then
                                            runTime = 0.0
                                        End If

                                        ' When Doubles.IsZero reports runTime as zero, a 20-second
                                        ' sweep is used instead, so the animation never gets a
                                        ' zero duration.
                                        If Doubles.IsZero(runTime) Then
                                            runTime = 20
                                        End If

                                        ' The animation is linear. For example, with runTime 12,
                                        ' the edge sits at offset 0.25 after 3 seconds and at 0.5
                                        ' after 6 seconds.
                                        _offsetAnimation1.Duration = TimeSpan.FromSeconds(runTime)
                                        _offsetAnimation2.Duration = TimeSpan.FromSeconds(runTime)

                                        If Application.Current IsNot Nothing Then
                                            ' Begin against the main window resolves the stop
                                            ' names in its name scope and restarts the sweep from
                                            ' offset 0 on each call. Passing True makes the
                                            ' storyboard controllable, which Dispose needs in
                                            ' order to Remove it.
                                            _backgroundAnimation.Begin(Application.Current.MainWindow, True)
                                        End If

                                    End Sub)
        End Sub

        ''' <summary>
        ''' Does nothing until CreateGradientBrush has built the stops. Otherwise it recolors both
        ''' pairs on the dispatcher and then tells bindings the brush changed.
        ''' </summary>
        Private Sub ChangeBackgroundColor(startingColor As Color, endingColor As Color)
            If _stop1 IsNot Nothing AndAlso _stop2 IsNot Nothing AndAlso _stop3 IsNot Nothing AndAlso _stop4 IsNot Nothing Then
                GetADispatcher().Invoke(Sub()
                                            _stop1.Color = startingColor
                                            _stop2.Color = startingColor
                                            _stop3.Color = endingColor
                                            _stop4.Color = endingColor
                                        End Sub)
                NotifyPropertyChanged("MoveBackgroundBrush")
            End If
        End Sub

        ''' <summary>
        ''' Restarts the sweep when the goable is running but the cache holds no positive time.
        ''' Example: a goable enters Running with TimeRemaining 0, so the cache becomes 0. A later
        ''' TimeRemaining of 8 starts an 8-second sweep and caches 8, and later updates with a
        ''' positive cache are ignored.
        ''' </summary>
        Private Sub HandleRemainingTimeChanged()
            If Not (_cachedTimeRemaining > 0.0) AndAlso BackingGoable.State.IsRunning Then
                StartAnimatedBackground(BackingGoable.TimeRemaining)
            End If
        End Sub

#End Region
#Region "Static Getters"

        ''' <summary>
        ''' Each shared getter follows one pattern: with an Application, it looks up and caches the
        ''' resource brush on first use; without one, it returns the matching Default brush. A
        ''' missing resource key makes FindResource throw.
        ''' </summary>
        Public Shared ReadOnly Property NotEditingBackgroundBrush As SolidColorBrush
            Get
                If Application.Current IsNot Nothing Then
                    If _notEditingBackgroundBrush Is Nothing Then
                        _notEditingBackgroundBrush = Application.Current.FindResource("NotEditingBackgroundBrush")
                    End If
                    Return _notEditingBackgroundBrush
                Else
                    Return DefaultNotEditingBackgroundBrush
                End If
            End Get
        End Property
        Public Shared ReadOnly Property DisarmedBackgroundBrush As SolidColorBrush
            Get
                If Application.Current IsNot Nothing Then
                    If _disarmedBackgroundBrush Is Nothing Then
                        _disarmedBackgroundBrush = Application.Current.FindResource("IsIdleBackgroundBrush")
                    End If
                    Return _disarmedBackgroundBrush
                Else
                    Return DefaultDisarmedBackgroundBrush
                End If
            End Get
        End Property

        ''' <summary>
        ''' Shared by StateBackgroundColor and StateBorderColor for the loaded state.
        ''' </summary>
        Public Shared ReadOnly Property ArmedBackgroundBrush As SolidColorBrush
            Get
                If Application.Current IsNot Nothing Then
                    If _armedBackgroundBrush Is Nothing Then
                        _armedBackgroundBrush = Application.Current.FindResource("IsLoadedBackgroundBrush")
                    End If
                    Return _armedBackgroundBrush
                Else
                    Return DefaultArmedBackgroundBrush
                End If
            End Get
        End Property

        Public Shared ReadOnly Property ActiveBackgroundBrush As SolidColorBrush
            Get
                If Application.Current IsNot Nothing Then
                    If _activeBackgroundBrush Is Nothing Then
                        _activeBackgroundBrush = Application.Current.FindResource("IsRunningStartingBackgroundBrush")
                    End If
                    Return _activeBackgroundBrush
                Else
                    Return DefaultActiveBackgroundBrush
                End If
            End Get
        End Property

        Public Shared ReadOnly Property FinishedBackgroundBrush As SolidColorBrush
            Get
                If Application.Current IsNot Nothing Then
                    If _finishedBackgroundBrush Is Nothing Then
                        _finishedBackgroundBrush = Application.Current.FindResource("IsCompletedBackgroundBrush")
                    End If
                    Return _finishedBackgroundBrush
                Else
                    Return DefaultFinishedBackgroundBrush
                End If
            End Get
        End Property

        ''' <summary>
        ''' Not used by the state mappings here; it is exposed for hover styling.
        ''' </summary>
        Public Shared ReadOnly Property HoverBrush As SolidColorBrush
            Get
                If Application.Current IsNot Nothing Then
                    If _hoverBrush Is Nothing Then
                        _hoverBrush = Application.Current.FindResource("HoverBrush")
                    End If
                    Return _hoverBrush
                Else
                    Return DefaultHoverBrush
                End If
            End Get
        End Property

        Public Shared ReadOnly Property AbortedBackgroundBrush As SolidColorBrush
            Get
                If Application.Current IsNot Nothing Then
                    If _abortedBackgroundBrush Is Nothing Then
                        _abortedBackgroundBrush = Application.Current.FindResource("IsFaultedBackgroundBrush")
                    End If
                    Return _abortedBackgroundBrush
                Else
                    Return DefaultAbortedBackgroundBrush
                End If
            End Get
        End Property

        Public Shared ReadOnly Property PartiallyArmedBackgroundBrush As SolidColorBrush
            Get
                If Application.Current IsNot Nothing Then
                    If _partiallyArmedBackgroundBrush Is Nothing Then
                        _partiallyArmedBackgroundBrush = Application.Current.FindResource("IsPartiallyLoadedStartingBackgroundBrush")
                    End If
                    Return _partiallyArmedBackgroundBrush
                Else
                    Return DefaultPartiallyArmedBackgroundBrush
                End If
            End Get
        End Property
        ''' <summary>
        ''' Looks up the "IsIdleForegroundBrush" key, the same key DisarmedForegroundBrush uses, but
        ''' caches it in its own field.
        ''' </summary>
        Public Shared ReadOnly Property NotEditingForegroundBrush As SolidColorBrush
            Get
                If Application.Current IsNot Nothing Then
                    If _notEditingForegroundBrush Is Nothing Then
                        _notEditingForegroundBrush = Application.Current.FindResource("IsIdleForegroundBrush")
                    End If
                    Return _notEditingForegroundBrush
                Else
                    Return DefaultNotEditingForegroundBrush
                End If
            End Get
        End Property

        Public Shared ReadOnly Property DisarmedForegroundBrush As SolidColorBrush
            Get
                If Application.Current IsNot Nothing Then
                    If _disarmedForegroundBrush Is Nothing Then
                        _disarmedForegroundBrush = Application.Current.FindResource("IsIdleForegroundBrush")
                    End If
                    Return _disarmedForegroundBrush
                Else
                    Return DefaultDisarmedForegroundBrush
                End If
            End Get
        End Property

        Public Shared ReadOnly Property ArmedForegroundBrush As SolidColorBrush
            Get
                If Application.Current IsNot Nothing Then
                    If _armedForegroundBrush Is Nothing Then
                        _armedForegroundBrush = Application.Current.FindResource("IsLoadedForegroundBrush")
                    End If
                    Return _armedForegroundBrush
                Else
                    Return DefaultArmedForegroundBrush
                End If
            End Get
        End Property

        ''' <summary>
        ''' Cached in _goingForegroundBrush under the "IsRunningForegroundBrush" key.
        ''' </summary>
        Public Shared ReadOnly Property ActiveForegroundBrush As SolidColorBrush
            Get
                If Application.Current IsNot Nothing Then
                    If _goingForegroundBrush Is Nothing Then
                        _goingForegroundBrush = Application.Current.FindResource("IsRunningForegroundBrush")
                    End If
                    Return _goingForegroundBrush
                Else
                    Return DefaultActiveForegroundBrush
                End If
            End Get
        End Property

        Public Shared ReadOnly Property FinishedForegroundBrush As SolidColorBrush
            Get
                If Application.Current IsNot Nothing Then
                    If _finishedForegroundBrush Is Nothing Then
                        _finishedForegroundBrush = Application.Current.FindResource("IsCompletedForegroundBrush")
                    End If
                    Return _finishedForegroundBrush
                Else
                    Return DefaultFinishedForegroundBrush
                End If
            End Get
        End Property

        Public Shared ReadOnly Property AbortedForegroundBrush As SolidColorBrush
            Get
                If Application.Current IsNot Nothing Then
                    If _abortedForegroundBrush Is Nothing Then
                        _abortedForegroundBrush = Application.Current.FindResource("IsFaultedForegroundBrush")
                    End If
                    Return _abortedForegroundBrush
                Else
                    Return DefaultAbortedForegroundBrush
                End If
            End Get
        End Property

        Public Shared ReadOnly Property PartiallyArmedForegroundBrush As SolidColorBrush
            Get
                If Application.Current IsNot Nothing Then
                    If _partiallyArmedForegroundBrush Is Nothing Then
                        _partiallyArmedForegroundBrush = Application.Current.FindResource("IsPartiallyLoadedForegroundBrush")
                    End If
                    Return _partiallyArmedForegroundBrush
                Else
                    Return DefaultPartiallyArmedForegroundBrush
                End If
            End Get
        End Property

#End Region
#Region "Methods"

        ''' <summary>
        ''' The base refuses the operation with an ArgumentException that names this instance; view
        ''' models that support it override the method.
        ''' </summary>
        Public Overridable Function AddToSequenceStep(sequenceStepVM As SequenceStepVM) As IAddableToSequenceStep Implements IAddableToSequenceStep.AddToSequenceStep
            Throw New ArgumentException(String.Format("{0} cannot be added to a sequence step.", Me))
        End Function

        ''' <summary>
        ''' Same refusal pattern as AddToSequenceStep, for deletion from a cue.
        ''' </summary>
        Public Overridable Function DeleteFromCue(cueVM As CueVM) As Boolean Implements IAddableToSequenceStep.DeleteFromCue
            Throw New ArgumentException(String.Format("{0} cannot be deleted from a cue.", Me))
        End Function

        ''' <summary>
        ''' Copy operations are refused the same way unless a derived class overrides them.
        ''' </summary>
        Public Overridable Sub CopyAndAddToSequenceStep(sequenceStepVM As SequenceStepVM)
            Throw New ArgumentException(String.Format("{0} cannot be copied and added to a sequence step.", Me))
        End Sub

        Public Overridable Sub CopyAndAddToCue(cueVM As CueVM)
            Throw New ArgumentException(String.Format("{0} cannot be copied and added to a cue.", Me))
        End Sub

        ''' <summary>
        ''' Shows a modal message box and returns Nothing, so callers must handle a Nothing editor.
        ''' </summary>
        Public Overridable Function GetEditorVM() As BaseGoableEditorVM
            MsgBox(String.Format("{0} does not have an editor.", Me), MsgBoxStyle.OkOnly, Nothing)
            Return Nothing
        End Function

        ''' <summary>
        ''' Detaches both event handlers so the goable and executor stop calling into this instance,
        ''' then tears down the storyboard and the stop names in the main window.
        ''' </summary>
        Public Overridable Sub Dispose() Implements IDisposable.Dispose
            If _executor IsNot Nothing Then
                RemoveHandler DirectCast(_executor, INotifyPropertyChanged).PropertyChanged, AddressOf HandleExecutorPropertyChanged
            End If

            If Me.BackingGoable IsNot Nothing Then
                RemoveHandler _BackingGoable.PropertyChanged, AddressOf HandleBackingGoablePropertyChanged
            End If

            ' Storyboard cleanup runs on the dispatcher and only when an Application exists and
            ' the storyboard was created.
            If Application.Current IsNot Nothing AndAlso _backgroundAnimation IsNot Nothing Then
                GetADispatcher().Invoke(Sub()
                                            Dim window As Window = Application.Current.MainWindow
                                            If window IsNot Nothing Then
                                                ' Remove stops the controllable storyboard started
                                                ' by StartAnimatedBackground and clears its effect
                                                ' on the stops.
                                                _backgroundAnimation.Remove(window)
                                                ' UnregisterName throws for a name that is not
                                                ' registered. Checking FindName first covers stops
                                                ' that were never registered because no Application
                                                ' existed when the gradient was built.
                                                If _stop2Name IsNot Nothing AndAlso window.FindName(_stop2Name) IsNot Nothing Then
                                                    window.UnregisterName(_stop2Name)
                                                End If
                                                If _stop3Name IsNot Nothing AndAlso window.FindName(_stop3Name) IsNot Nothing Then
                                                    window.UnregisterName(_stop3Name)
                                                End If
                                            End If
                                        End Sub)
            End If
        End Sub

#End Region
#Region "Member Variables"

        Private _executor As IGoable
        ''' <summary>
        ''' The setter always detaches from the previous executor before attaching to the new one,
        ''' so at most one executor drives HandleExecutorPropertyChanged. DirectCast requires every
        ''' non-Nothing executor to implement INotifyPropertyChanged.
        ''' </summary>
        Private Property Executor As IGoable
            Get
                Return _executor
            End Get
            Set(value As IGoable)
                If _executor IsNot Nothing Then
                    RemoveHandler DirectCast(_executor, INotifyPropertyChanged).PropertyChanged, AddressOf HandleExecutorPropertyChanged
                End If

                _executor = value

                If _executor IsNot Nothing Then
                    AddHandler DirectCast(_executor, INotifyPropertyChanged).PropertyChanged, AddressOf HandleExecutorPropertyChanged
                End If
            End Set
        End Property

#End Region


        ''' <summary>
        ''' Routes the goable's change notifications. A State change re-raises the state-dependent
        ''' bindings and recolors the background. A TimeRemaining change may restart the sweep. An
        ''' Executor change re-resolves and rehooks the executor.
        ''' </summary>
        Protected Sub HandleBackingGoablePropertyChanged(sender As Object, e As PropertyChangedEventArgs)
            If e.PropertyName = "State" Then
                NotifyPropertyChanged("ForegroundBrush")
                NotifyPropertyChanged("State")
                NotifyPropertyChanged("StateBackgroundColor")
                NotifyPropertyChanged("StateBorderColor")
                ' Runs after the notifications, so the brush bindings refresh before the gradient
                ' colors and animation change.
                UpdateBackground()
            End If

            If e.PropertyName = "TotalTime" Then
                NotifyPropertyChanged("TotalTime")
                NotifyPropertyChanged("TotalTimeLabel")
            End If

            If e.PropertyName = "TimeRemaining" Then
                NotifyPropertyChanged("TimeRemaining")
                NotifyPropertyChanged("TimeRemainingLabel")
                ' May start a new sweep when the goable is running and the cached remaining time
                ' is not positive.
                HandleRemainingTimeChanged()
            End If

            If e.PropertyName = "Executor" Then
                ' Goes through the Executor property so the handler moves from the old executor
                ' object to the new one.
                Executor = Me.BackingGoable.GetExecutorOfType(Of BaseTrigger)(BackingGoable.Executor)
            End If
        End Sub

        ''' <summary>
        ''' Lets the executor's state color the background only while the goable itself is not
        ''' running, so a running sweep is never overwritten. A running executor shows the armed
        ''' color, and an idle one shows the disarmed color.
        ''' </summary>
        Private Sub HandleExecutorPropertyChanged(sender As Object, e As PropertyChangedEventArgs)
            If e.PropertyName = "State" AndAlso Not BackingGoable.State.IsRunning Then
                If Executor IsNot Nothing AndAlso Executor.State.IsRunning Then
                    ChangeBackgroundColor(_armedBackgroundColor, _armedBackgroundColor)
                End If

                If Executor IsNot Nothing AndAlso Executor.State.IsIdle Then
                    ChangeBackgroundColor(_disarmedBackgroundColor, _disarmedBackgroundColor)
                End If
            End If
        End Sub

    End Class
End Namespace
