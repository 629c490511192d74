' Base view model that turns an OldMovement's status into the colors of a movement cell. It caches
' state colors and brushes from the application's resources once, builds a four-stop
' LinearGradientBrush exposed as MoveBackgroundBrush, and then recolors or animates that brush as
' the movement changes. The constructor subscribes to the backing movement's PropertyChanged:
' Status changes flow into UpdateBackground, which sets the Is* flags and picks a color pair or
' starts the running sweep, and TimeRemaining changes flow into HandleRemainingTimeChanged, which
' may restart that sweep. CreateGradientBrush must run before any recoloring, because
' ChangeBackgroundColor does nothing until all four stops exist. Subclasses supply the stagehand
' view model and the action and direction labels and color, drawing on the protected constants.
Imports system.Collections.ObjectModel
Imports Zenletix.SpikemarkCore
Imports Zenletix.SpikemarkCore.Persistence.V2.Models

Imports System.ComponentModel

Namespace ViewModels.Movements
    ''' <summary>
    ''' Must be subclassed; the shared colors, state flags and gradient machinery live here, while
    ''' each subclass chooses what its labels and direction color say.
    ''' </summary>
    Public MustInherit Class OldMovementVM
        Inherits BaseViewModel

        ''' <summary>
        ''' Shared state background colors as ARGB hex strings for callers that need plain strings;
        ''' the cell brush itself takes its colors from the resources looked up in the constructor
        ''' instead.
        ''' </summary>
        Public Shared ReadOnly RUNNING_BACKGROUND As String = "#FF00FF7F"
        Public Shared ReadOnly COMPLETED_BACKGROUND As String = "#400000FF"
        Public Shared ReadOnly FAULTED_BACKGROUND As String = "#40FFFF00"
        Public Shared ReadOnly LOADED_BACKGROUND As String = "#40FF0000"
        Public Shared ReadOnly TRANSPARENT_BACKGROUND As String = "#00000000"

        ''' <summary>
        ''' Direction color as an ARGB hex string that a subclass's DirectionColor can return when
        ''' none of the paired colors below apply.
        ''' </summary>
        Protected Const DEFAULT_DIRECTION_COLOR As String = "#FFABABAB"

        ''' <summary>
        ''' Forward and reverse label and color pairs, grouped by prefix, for subclasses to return
        ''' from DirectionLabel and DirectionColor.
        ''' </summary>
        Protected Const TRACKING_FWD_LABEL As String = "ONSTAGE"
        Protected Const TRACKING_REV_LABEL As String = "OFFSTAGE"
        Protected Const TRACKING_FWD_COLOR As String = "#FFFFA95E"
        Protected Const TRACKING_REV_COLOR As String = "#FFFFD2AB"

        Protected Const FLYING_FWD_LABEL As String = "OUT"
        Protected Const FLYING_REV_LABEL As String = "IN"
        Protected Const FLYING_FWD_COLOR As String = "#FFADD5F7"
        Protected Const FLYING_REV_COLOR As String = "#FFA0D68A"

        Protected Const LIFTING_FWD_LABEL As String = "UP"
        Protected Const LIFTING_REV_LABEL As String = "DOWN"
        Protected Const LIFTING_FWD_COLOR As String = "#FFADD5F7"
        Protected Const LIFTING_REV_COLOR As String = "#FFA0D68A"

        Protected Const ROTATING_FWD_LABEL As String = "CW"
        Protected Const ROTATING_REV_LABEL As String = "CCW"
        Protected Const ROTATING_FWD_COLOR As String = "#FFC08AD6"
        Protected Const ROTATING_REV_COLOR As String = "#FFFFABF1"

        ''' <summary>
        ''' Verb texts for ActionLabel, one per prefix, with OTHER_ACTION_LABEL as the generic
        ''' choice.
        ''' </summary>
        Protected Const DECK_WINCH_ACTION_LABEL As String = "Tracks"
        Protected Const HOIST_ACTION_LABEL As String = "Flies"
        Protected Const LIFT_ACTION_LABEL As String = "Lifts"
        Protected Const ROTATOR_ACTION_LABEL As String = "Rotates"
        Protected Const OTHER_ACTION_LABEL As String = "Moves"

        ' for reasons unknown, these properties seem getting cleared on Revert(); we may cache them here:
        Private ReadOnly _notEditingBackgroundColor As System.Windows.Media.Color
        Private ReadOnly _idleBackgroundColor As System.Windows.Media.Color
        Private ReadOnly _loadedBackgroundColor As System.Windows.Media.Color
        Private ReadOnly _runningBackgroundColor As System.Windows.Media.Color
        Private ReadOnly _completeBackgroundColor As System.Windows.Media.Color
        Private ReadOnly _faultedBackgroundColor As System.Windows.Media.Color
        Private ReadOnly _partiallyLoadedBackgroundColor As System.Windows.Media.Color
        ''' <summary>
        ''' Foreground brushes paired with the background colors above; UpdateBackground assigns one
        ''' of them through ForegroundBrush so bindings are notified.
        ''' </summary>
        Private ReadOnly _notEditingForegroundBrush As System.Windows.Media.Brush
        Private ReadOnly _idleForegroundBrush As System.Windows.Media.Brush
        Private ReadOnly _loadedForegroundBrush As System.Windows.Media.Brush
        Private ReadOnly _runningForegroundBrush As System.Windows.Media.Brush
        Private ReadOnly _completeForegroundBrush As System.Windows.Media.Brush
        Private ReadOnly _faultForegroundBrush As System.Windows.Media.Brush
        Private ReadOnly _partiallyLoadForegroundBrush As System.Windows.Media.Brush

        ''' <summary>
        ''' The wrapped model, fixed for this object's lifetime; its Status and TimeRemaining drive
        ''' the cell colors through the handler attached in the constructor.
        ''' </summary>
        Private ReadOnly _backingOldMovement As OldMovement

        ''' <summary>
        ''' Set to the idle color in the constructor and not reassigned elsewhere in this class; the
        ''' colors actually shown live on the gradient stops.
        ''' </summary>
        Private _startingBackgroundColor As System.Windows.Media.Color
        Private _endingBackgroundColor As System.Windows.Media.Color
        Private _foregroundBrush As System.Windows.Media.Brush
        ''' <summary>
        ''' Offsets start at 0 and 0.01; their setters apply no range check, and subclasses may
        ''' override the properties.
        ''' </summary>
        Protected _startingBackgroundOffset As Double = 0.00
        Protected _endingBackgroundOffset As Double = 0.01
        ''' <summary>
        ''' Set through ParentOldMovement; Nothing means no parent, which makes ParentId return
        ''' Guid.Empty and HasParent False.
        ''' </summary>
        Protected _parentOldMovement As OldMovement = Nothing

        Public MustOverride ReadOnly Property BackingStagehandVm As Stagehands.StagehandVM

        ''' <summary>
        ''' State flags mirrored from the model's Status by UpdateBackground; idle starts True so a
        ''' new cell reads as idle before the first status change, and _isEditing backs NotEditing.
        ''' </summary>
        Private _isEditing As Boolean = False
        Private _isRunning As Boolean = False
        Private _isCompleted As Boolean = False
        Private _isFaulted As Boolean = False
        Private _isIdle As Boolean = True
        Private _isLoaded As Boolean = False
        Private _isPartiallyLoaded As Boolean = False

        Public MustOverride ReadOnly Property ActionLabel As String
        Public MustOverride ReadOnly Property DirectionLabel As String
        Public MustOverride ReadOnly Property DirectionColor As String

        ''' <summary>
        ''' Stored as passed in and exposed read-only through AuthProvider.
        ''' </summary>
        Private _authProvider As IAuthorizationProvider

        ''' <summary>
        ''' The resource lookups run only when a WPF Application exists; without one, every cached
        ''' color keeps its default Color value and every cached brush stays Nothing. When an
        ''' Application does exist, FindResource throws if any of the keys is missing.
        ''' </summary>
        Public Sub New(ByVal oldMovement As OldMovement, ByVal authProvider As IAuthorizationProvider)
            MyBase.New(False)

            _backingOldMovement = oldMovement
            _authProvider = authProvider
            ' From here on, IsFirstMovement, Status and TimeRemaining changes on the model are
            ' routed through HandleBackingMovementPropertyChanged.
            AddHandler _backingOldMovement.PropertyChanged, AddressOf HandleBackingMovementPropertyChanged

            If System.Windows.Application.Current IsNot Nothing Then
                _notEditingBackgroundColor = CType(System.Windows.Application.Current.FindResource("NotEditingBackgroundColor"), System.Windows.Media.Color)
                _idleBackgroundColor = CType(System.Windows.Application.Current.FindResource("IsIdleBackgroundColor"), System.Windows.Media.Color)
                _loadedBackgroundColor = CType(System.Windows.Application.Current.FindResource("IsLoadedBackgroundColor"), System.Windows.Media.Color)
                _runningBackgroundColor = CType(System.Windows.Application.Current.FindResource("IsRunningStartingBackgroundColor"), System.Windows.Media.Color)
                _completeBackgroundColor = CType(System.Windows.Application.Current.FindResource("IsCompletedBackgroundColor"), System.Windows.Media.Color)
                _faultedBackgroundColor = CType(System.Windows.Application.Current.FindResource("IsFaultedBackgroundColor"), System.Windows.Media.Color)
                _partiallyLoadedBackgroundColor = CType(System.Windows.Application.Current.FindResource("IsPartiallyLoadedStartingBackgroundColor"), System.Windows.Media.Color)
                _notEditingForegroundBrush = CType(System.Windows.Application.Current.FindResource("IsIdleForegroundBrush"), System.Windows.Media.Brush)
                _idleForegroundBrush = CType(System.Windows.Application.Current.FindResource("IsIdleForegroundBrush"), System.Windows.Media.Brush)
                _loadedForegroundBrush = CType(System.Windows.Application.Current.FindResource("IsLoadedForegroundBrush"), System.Windows.Media.Brush)
                _runningForegroundBrush = CType(System.Windows.Application.Current.FindResource("IsRunningForegroundBrush"), System.Windows.Media.Brush)
                _completeForegroundBrush = CType(System.Windows.Application.Current.FindResource("IsCompletedForegroundBrush"), System.Windows.Media.Brush)
                _faultForegroundBrush = CType(System.Windows.Application.Current.FindResource("IsFaultedForegroundBrush"), System.Windows.Media.Brush)
                _partiallyLoadForegroundBrush = CType(System.Windows.Application.Current.FindResource("IsPartiallyLoadedForegroundBrush"), System.Windows.Media.Brush)
            End If

            ' Both ends start idle, so the gradient shows one flat color until a status arrives.
            _startingBackgroundColor = _idleBackgroundColor
            _endingBackgroundColor = _idleBackgroundColor
            _foregroundBrush = _idleForegroundBrush

            ' Builds the stops and storyboard now, so ChangeBackgroundColor and
            ' StartAnimatedBackground have stops to work on from the start.
            Me.CreateGradientBrush()
        End Sub

        Public ReadOnly Property BackingOldMovement As OldMovement
            Get
                Return _backingOldMovement
            End Get
        End Property

        Public ReadOnly Property StartingBackgroundColor As System.Windows.Media.Color
            Get
                Return _startingBackgroundColor
            End Get
        End Property

        Public ReadOnly Property EndingBackgroundColor As System.Windows.Media.Color
            Get
                Return _endingBackgroundColor
            End Get
        End Property

        Public Property ForegroundBrush As System.Windows.Media.Brush
            Get
                Return _foregroundBrush
            End Get
            Set(value As System.Windows.Media.Brush)
                ' The comparison is by reference: assigning the same brush instance raises no
                ' notification, but a new instance with the same color does.
                If _foregroundBrush IsNot value Then
                    _foregroundBrush = value
                    NotifyPropertyChanged("ForegroundBrush")
                End If
            End Set
        End Property

        ''' <summary>
        ''' Unlike ForegroundBrush, this raises PropertyChanged on every set, even when the value is
        ''' unchanged.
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
        ''' Returned as a Visibility so it can be bound directly: Hidden, which keeps the layout
        ''' space, for the first movement and Visible otherwise; it is refreshed when the model
        ''' raises IsFirstMovement.
        ''' </summary>
        Public ReadOnly Property IsFirstMovement As System.Windows.Visibility
            Get
                If _backingOldMovement.IsFirstMovement Then
                    Return System.Windows.Visibility.Hidden
                Else
                    Return System.Windows.Visibility.Visible
                End If
            End Get
        End Property

        ''' <summary>
        ''' Stagehand ID of the parent movement, or Guid.Empty when there is no parent.
        ''' </summary>
        Public ReadOnly Property ParentId As Guid
            Get
                If Me.ParentOldMovement IsNot Nothing Then
                    Return Me.ParentOldMovement.Stagehand.ID
                End If

                Return Guid.Empty
            End Get
        End Property

        Public ReadOnly Property HasParent As Boolean
            Get
                Return Me.ParentOldMovement IsNot Nothing
            End Get
        End Property

        ''' <summary>
        ''' Also raises ParentId and HasParent, because both are computed from this field and have
        ''' no setters of their own.
        ''' </summary>
        Public Property ParentOldMovement As OldMovement
            Get
                Return _parentOldMovement
            End Get
            Set(value As OldMovement)
                _parentOldMovement = value
                NotifyPropertyChanged("ParentOldMovement")
                NotifyPropertyChanged("ParentId")
                NotifyPropertyChanged("HasParent")
            End Set
        End Property

        ''' <summary>
        ''' Reads the model's Children on every call and raises no notification of its own, so
        ''' bindings see a change only when they read the value again.
        ''' </summary>
        Public ReadOnly Property HasChildren As Boolean
            Get
                Return BackingOldMovement.Children.Count > 0
            End Get
        End Property

        ''' <summary>
        ''' Reads and writes _isEditing directly; UpdateBackground treats True as the not-editing
        ''' mode and shows the fixed not-editing colors.
        ''' </summary>
        Public Property NotEditing As Boolean
            Get
                Return _isEditing
            End Get
            Set(value As Boolean)
                _isEditing = value
                NotifyPropertyChanged("NotEditing")
            End Set
        End Property

        ''' <summary>
        ''' Set by UpdateBackground and read by HandleRemainingTimeChanged when it decides whether
        ''' to restart the sweep.
        ''' </summary>
        Public Property IsRunning() As Boolean
            Get
                Return _isRunning
            End Get
            Set(value As Boolean)
                _isRunning = value
                NotifyPropertyChanged("IsRunning")
            End Set
        End Property

        Public Property IsCompleted() As Boolean
            Get
                Return _isCompleted
            End Get
            Set(value As Boolean)
                _isCompleted = value
                NotifyPropertyChanged("IsCompleted")
            End Set
        End Property

        Public Property IsFaulted() As Boolean
            Get
                Return _isFaulted
            End Get
            Set(value As Boolean)
                _isFaulted = value
                NotifyPropertyChanged("IsFaulted")
            End Set
        End Property

        Public Property IsIdle() As Boolean
            Get
                Return _isIdle
            End Get
            Set(value As Boolean)
                _isIdle = value
                NotifyPropertyChanged("IsIdle")
            End Set
        End Property

        Public Property IsLoaded() As Boolean
            Get
                Return _isLoaded
            End Get
            Set(value As Boolean)
                _isLoaded = value
                NotifyPropertyChanged("IsLoaded")
            End Set
        End Property

        Public Property IsPartiallyLoaded As Boolean
            Get
                Return _isPartiallyLoaded
            End Get
            Set(value As Boolean)
                _isPartiallyLoaded = value
                NotifyPropertyChanged("IsPartiallyLoaded")
            End Set
        End Property

        Public ReadOnly Property AuthProvider As IAuthorizationProvider
            Get
                Return _authProvider
            End Get
        End Property

        ''' <summary>
        ''' When editing, the five comparisons against Status are mutually exclusive, so at most one
        ''' of them holds. IsIdle is True only when none match, which leaves exactly one flag True.
        ''' Because only one flag is set, the order of the If lines below does not matter. Running
        ''' is the only case that animates, over TotalTime seconds, instead of setting a flat color
        ''' pair. In not-editing mode the flags keep their previous values and only the colors
        ''' change.
        ''' </summary>
        Public Overridable Sub UpdateBackground()

            If Me.NotEditing Then
                Me.ChangeBackgroundColor(_notEditingBackgroundColor, _notEditingBackgroundColor)

                ' set the foreground brush to the fixed, not editing brush
                ForegroundBrush = _notEditingForegroundBrush
            Else
                Dim loadedState = BackingOldMovement.Status = MovementStateEnum.Loaded
                Dim runningState = BackingOldMovement.Status = MovementStateEnum.Running
                Dim completeState = BackingOldMovement.Status = MovementStateEnum.Completed
                Dim faultState = BackingOldMovement.Status = MovementStateEnum.Faulted
                Dim partialState = BackingOldMovement.Status = MovementStateEnum.PartiallyLoaded

                Me.IsLoaded = loadedState
                Me.IsRunning = runningState
                Me.IsCompleted = completeState
                Me.IsFaulted = faultState
                Me.IsPartiallyLoaded = partialState
                ' On Boolean operands, And is a logical AND that evaluates every operand, which is
                ' harmless for plain locals.
                Me.IsIdle = Not runningState And Not completeState And Not faultState And Not loadedState And Not partialState

                If IsLoaded Then Me.ChangeBackgroundColor(_loadedBackgroundColor, _loadedBackgroundColor)
                If IsLoaded Then ForegroundBrush = _loadedForegroundBrush

                ' Passes TotalTime as the run time; StartAnimatedBackground turns a zero or
                ' negative value into its fallback duration.
                If IsRunning Then Me.StartAnimatedBackground(_backingOldMovement.TotalTime)
                If IsRunning Then ForegroundBrush = _runningForegroundBrush

                If IsCompleted Then Me.ChangeBackgroundColor(_completeBackgroundColor, _completeBackgroundColor)
                If IsCompleted Then ForegroundBrush = _completeForegroundBrush

                If IsFaulted Then Me.ChangeBackgroundColor(_faultedBackgroundColor, _faultedBackgroundColor)
                If IsFaulted Then ForegroundBrush = _faultForegroundBrush

                If IsPartiallyLoaded Then Me.ChangeBackgroundColor(_partiallyLoadedBackgroundColor, _partiallyLoadedBackgroundColor)
                If IsPartiallyLoaded Then ForegroundBrush = _partiallyLoadForegroundBrush

                If Me.IsIdle Then Me.ChangeBackgroundColor(_idleBackgroundColor, _idleBackgroundColor)
                If Me.IsIdle Then ForegroundBrush = _idleForegroundBrush
            End If
        End Sub


        ''' <summary>
        ''' The setter raises no notification, so CreateGradientBrush raises MoveBackgroundBrush
        ''' itself after assigning it.
        ''' </summary>
        Private _MoveBackgroundBrush As System.Windows.Media.Brush
        ' this is the background brush for the entire movement cell; it gets generated in CreateGradientBrush()
        Public Property MoveBackgroundBrush As System.Windows.Media.Brush
            Get
                Return _MoveBackgroundBrush
            End Get
            Set(ByVal value As System.Windows.Media.Brush)
                _MoveBackgroundBrush = value
            End Set
        End Property

        ' GradientBrush is a static brush; keep track of it so we can change it when running:)
        Private _gradientBrush As System.Windows.Media.LinearGradientBrush
        ''' <summary>
        ''' Holds the two offset animations; each CreateGradientBrush call replaces it.
        ''' </summary>
        Private _backgroundAnimation As System.Windows.Media.Animation.Storyboard
        Private _stop1 As System.Windows.Media.GradientStop
        Private _stop2 As System.Windows.Media.GradientStop
        Private _stop3 As System.Windows.Media.GradientStop
        Private _stop4 As System.Windows.Media.GradientStop
        ''' <summary>
        ''' Generated names under which the middle stops are registered on the main window; the
        ''' storyboard targets reach the stops through these names.
        ''' </summary>
        Private _stop2Name As String
        Private _stop3Name As String
        Private _offsetAnimation1 As System.Windows.Media.Animation.DoubleAnimation
        Private _offsetAnimation2 As System.Windows.Media.Animation.DoubleAnimation
        ''' <summary>
        ''' TimeRemaining as captured at the last StartAnimatedBackground call;
        ''' HandleRemainingTimeChanged restarts the sweep only while this is not above 0.
        ''' </summary>
        Private _cachedTimeRemaining As Double = 0

        ''' <summary>
        ''' Each call replaces the brush, stops, names and storyboard. Stops 1 and 2 carry the
        ''' starting color and stops 3 and 4 the ending color, at offsets 0, 0, 1 and 1. With two
        ''' different colors this gives a blend across the whole cell, and moving the two middle
        ''' offsets together turns it into a hard edge at that point.
        ''' </summary>
        Public Sub CreateGradientBrush()
            _backgroundAnimation = New System.Windows.Media.Animation.Storyboard
            _gradientBrush = New System.Windows.Media.LinearGradientBrush()

            ' right now, we make a gradient such that we can *run* idle-loaded-running-complete by modifying stops 2&3:)
            _stop1 = New System.Windows.Media.GradientStop(_idleBackgroundColor, 0)
            _stop2 = New System.Windows.Media.GradientStop(_idleBackgroundColor, 0)
            _stop3 = New System.Windows.Media.GradientStop(_idleBackgroundColor, 1)
            _stop4 = New System.Windows.Media.GradientStop(_idleBackgroundColor, 1)

            ' Create unique stop names
            _stop2Name = "s" & Replace(Guid.NewGuid.ToString, "-", "")
            _stop3Name = "s" & Replace(Guid.NewGuid.ToString, "-", "")

            ' Register the names
            If System.Windows.Application.Current IsNot Nothing Then
                ' Registering the names on MainWindow puts them in its name scope, which is why
                ' Begin later uses MainWindow as the containing object.
                System.Windows.Application.Current.MainWindow.RegisterName(_stop2Name, _stop2)
                System.Windows.Application.Current.MainWindow.RegisterName(_stop3Name, _stop3)
            End If

            ' Add stops to the gradient brush
            _gradientBrush.GradientStops.Add(_stop1)
            _gradientBrush.GradientStops.Add(_stop2)
            _gradientBrush.GradientStops.Add(_stop3)
            _gradientBrush.GradientStops.Add(_stop4)

            ' Create new animations for transitioning the Offset property of the two middle stops
            _offsetAnimation1 = New System.Windows.Media.Animation.DoubleAnimation()
            _offsetAnimation1.From = 0.0
            _offsetAnimation1.To = 1.0
            _offsetAnimation1.Duration = TimeSpan.FromSeconds(0)
            System.Windows.Media.Animation.Storyboard.SetTargetName(_offsetAnimation1, _stop2Name)
            System.Windows.Media.Animation.Storyboard.SetTargetProperty(_offsetAnimation1, New System.Windows.PropertyPath(System.Windows.Media.GradientStop.OffsetProperty))

            _offsetAnimation2 = New System.Windows.Media.Animation.DoubleAnimation()
            _offsetAnimation2.From = 0.0
            _offsetAnimation2.To = 1.0
            _offsetAnimation2.Duration = TimeSpan.FromSeconds(0)
            System.Windows.Media.Animation.Storyboard.SetTargetName(_offsetAnimation2, _stop3Name)
            System.Windows.Media.Animation.Storyboard.SetTargetProperty(_offsetAnimation2, New System.Windows.PropertyPath(System.Windows.Media.GradientStop.OffsetProperty))

            ' Add the animations to the storyboard
            _backgroundAnimation.Children.Add(_offsetAnimation1)
            _backgroundAnimation.Children.Add(_offsetAnimation2)

            ' Set the MoveBackgroundBrush to the new LinearGradientBrush
            MoveBackgroundBrush = _gradientBrush
            ' Raised explicitly because the MoveBackgroundBrush setter does not notify.
            NotifyPropertyChanged("MoveBackgroundBrush")
        End Sub

        ' start a background animation for runtime seconds; this works *around* the main storyboard animations
        ' it would be preferable to simply create an animation for the controls whose brush property should change, but that's tricky
        ' and corresponds much more tightly to the individual animations
        Public Sub StartAnimatedBackground(runTime As Double)
            ' All of the work runs through Invoke on the application's dispatcher, which blocks
            ' the caller until it finishes. The block recolors the stops to running and idle,
            ' caches TimeRemaining clamped at 0, sets both offset animations to runTime seconds
            ' and restarts the storyboard.
            Me.GetADispatcher().Invoke(
                Sub()

                    ' Start with a background of RUNNING colors
                    Me.ChangeBackgroundColor(_runningBackgroundColor, _idleBackgroundColor)

                    ' Clamped so a negative remaining time counts as 0 for the check in
                    ' HandleRemainingTimeChanged.
                    _cachedTimeRemaining = _backingOldMovement.TimeRemaining
                    If _cachedTimeRemaining < 0 Then _cachedTimeRemaining = 0

                    ' Create an animation based on the current time remaining which shifts the background color from running to idle
                    Dim colorAnimation As New System.Windows.Media.Animation.DoubleAnimation With {
                        .From = 0.0,
                        .To = 1.0,
                        .Duration = TimeSpan.FromSeconds(_cachedTimeRemaining)
                    }

                    System.Windows.Media.Animation.Storyboard.SetTargetName(colorAnimation, _stop2Name)
                    System.Windows.Media.Animation.Storyboard.SetTargetProperty(colorAnimation, New System.Windows.PropertyPath(System.Windows.Media.GradientStop.OffsetProperty))

                    ' now make whatever adjustments are needed for future runs of the storyboard so that we can get 
                    ' correct background color filling even if the time hasn't started running:
                    _cachedTimeRemaining = _backingOldMovement.TimeRemaining
                    If runTime < 0 Then runTime = 0
                    ' A negative run time first becomes 0, and a value that Doubles.IsZero treats
                    ' as zero becomes 20. For example, a TotalTime of 0 gives a 20-second sweep.
                    If Doubles.IsZero(runTime) Then runTime = 20
                    _offsetAnimation1.Duration = TimeSpan.FromSeconds(runTime)
                    _offsetAnimation2.Duration = TimeSpan.FromSeconds(runTime)

                    ' Begin the storyboard
                    If System.Windows.Application.Current IsNot Nothing Then
                        ' Begins with isControllable set to True, on the window where the stop
                        ' names were registered. Each new Begin restarts the sweep from offset 0,
                        ' because both animations set an explicit From.
                        _backgroundAnimation.Begin(System.Windows.Application.Current.MainWindow, True)
                    End If

                End Sub)

        End Sub


        ' changes the background color immediately:)
        Private Sub ChangeBackgroundColor(startingColor As System.Windows.Media.Color, endingColor As System.Windows.Media.Color)

            If (_stop1 IsNot Nothing) AndAlso (_stop2 IsNot Nothing) AndAlso (_stop3 IsNot Nothing) AndAlso (_stop4 IsNot Nothing) Then
                Me.GetADispatcher().Invoke(
                    Sub()
                        ' Set both the pairs of stops to the selected color
                        _stop1.Color = startingColor
                        _stop2.Color = startingColor
                        _stop3.Color = endingColor
                        _stop4.Color = endingColor
                    End Sub)

                ' Notifies bindings even though the brush instance itself is unchanged.
                NotifyPropertyChanged("MoveBackgroundBrush")
            End If
        End Sub

        ''' <summary>
        ''' Prefers the application's dispatcher, so Invoke runs on the UI thread that owns the
        ''' stops. Without an application it falls back to the calling thread's own dispatcher,
        ''' where Invoke runs the delegate on that same thread.
        ''' </summary>
        Private Function GetADispatcher() As System.Windows.Threading.Dispatcher
            Dim appDispatcher As System.Windows.Threading.Dispatcher

            If My.Application IsNot Nothing Then
                appDispatcher = My.Application.Dispatcher
            Else
                appDispatcher = System.Windows.Threading.Dispatcher.CurrentDispatcher()
            End If

            Return appDispatcher
        End Function

        ''' <summary>
        ''' Restarts the sweep with the current TimeRemaining as its duration, but only while
        ''' running and while the cached value is 0 or less. For example, a start made with 0
        ''' seconds remaining gets a fresh sweep on the next tick. Once a start has cached a
        ''' positive value, later ticks leave the running sweep alone.
        ''' </summary>
        Private Sub HandleRemainingTimeChanged()
            ' only run if we're running and the cached time remaining is not above 0
            If Not (_cachedTimeRemaining > 0) AndAlso IsRunning Then
                Me.StartAnimatedBackground(_backingOldMovement.TimeRemaining)
            End If
            ' otherwise, do nothing
        End Sub

        ''' <summary>
        ''' Dispatches on the property name; any name other than these three is ignored.
        ''' </summary>
        Private Sub HandleBackingMovementPropertyChanged(ByVal sender As Object, ByVal e As PropertyChangedEventArgs)
            If e.PropertyName = "IsFirstMovement" Then
                NotifyPropertyChanged("IsFirstMovement")
            End If

            If e.PropertyName = "Status" Then
                ' Handle when the Status changes
                Me.UpdateBackground()
            End If

            If e.PropertyName = "TimeRemaining" Then
                ' Handle when the TimeRemaining changes, i.e. each second if we are running
                Me.HandleRemainingTimeChanged()
            End If

        End Sub

    End Class

End Namespace
