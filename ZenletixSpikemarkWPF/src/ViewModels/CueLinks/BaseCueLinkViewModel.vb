' View models that drive how a link between two cues is drawn. The base class works out a display
' status from its backing link and a shared global switch, then sets an accent colour string and a
' four-stop gradient brush for that status; the completion subclass supplies how long the loaded
' animation lasts. Status changes arrive through PropertyChanged handlers on the backing link and
' the global link singleton, and each one ends in UpdateStatusProperties, which picks one of the
' Set...Colors methods. The two middle gradient stops are registered by name on the main window so
' a storyboard can slide them from 0 to 1, and all brush changes run on the application
' dispatcher.
Imports System.Windows
Imports System.Windows.Media.Animation
Imports System.Windows.Threading
Imports Zenletix.SpikemarkCore
Imports Zenletix.SpikemarkCore.CueLinks

Namespace ViewModels.CueLinks
''' <summary>
''' Subclasses must implement the two temporary-value methods and may override GetLinkTime to set
''' the length of the loaded animation; the base version gives zero.
''' </summary>
Public MustInherit Class BaseCueLinkViewModel
    Inherits BaseViewModel

    ''' <summary>
    ''' These are filled from application resources in the constructor. When App.Current is Nothing
    ''' they keep their default Color value, and the brush is still built from them.
    ''' </summary>
    Protected ReadOnly _idleBackgroundColor As Media.Color
    Protected ReadOnly _loadedBackgroundColor As Media.Color
    Protected ReadOnly _runningBackgroundColor As Media.Color
    Protected ReadOnly _inactiveBackgroundColor As Media.Color
    Protected ReadOnly _idleForegroundBrush As Media.Brush
    Protected ReadOnly _loadedForegroundBrush As Media.Brush
    Protected ReadOnly _runningForegroundBrush As Media.Brush
    Protected ReadOnly _inactiveForegroundBrush As Media.Brush

    ''' <summary>
    ''' The backing link is subscribed to in the constructor, and its LinkStatus drives this view
    ''' model's colours.
    ''' </summary>
    Private ReadOnly _backingLink As BaseCueLink

    ''' <summary>
    ''' Parent and child view models must not be Nothing: the constructor reads
    ''' parentVm.AuthProvider and both BackingCue objects. The parent also supplies the sibling list
    ''' used by the sibling methods.
    ''' </summary>
    Private _parentCueViewModel As CueVM
    Private _childCueViewModel As CueVM

    Public MustOverride Sub UpdateFromTemporaryValue()

    Public MustOverride Sub InitializeTemporaryValue()


    Public Shared ReadOnly LINK_IDLE_COLOR As String = "#FFFFFFFF"
    Public Shared ReadOnly LINK_IDLE_BACKGROUND_COLOR As String = "#FFFFD48A"
    ''' <summary>
    ''' Only the accent strings are used here: each Set...Colors method puts one into
    ''' LinkAccentColor, and editing reuses the inactive accent.
    ''' </summary>
    Public Shared ReadOnly LINK_IDLE_ACCENT_COLOR As String = "#FFE6AF4F"
    Public Shared ReadOnly LINK_IDLE_LIST_BOX_COLOR As String = "#FFFFFFFF"

    Public Shared ReadOnly LINK_INACTIVE_COLOR As String = "#FFB8B8B8"
    Public Shared ReadOnly LINK_INACTIVE_BACKGROUND_COLOR As String = "#FFE1E1E1"
    Public Shared ReadOnly LINK_INACTIVE_ACCENT_COLOR As String = "#FFB1B1B1"
    Public Shared ReadOnly LINK_INACTIVE_LIST_BOX_COLOR As String = "#FFB8B8B8"

    Public Shared ReadOnly LINK_LOADED_COLOR As String = "#FFFFDBDB"
    Public Shared ReadOnly LINK_LOADED_BACKGROUND_COLOR As String = "#FFFF8A8A"
    Public Shared ReadOnly LINK_LOADED_ACCENT_COLOR As String = "#FFE64F4F"
    Public Shared ReadOnly LINK_LOADED_LIST_BOX_COLOR As String = "#40FF0000"

    Public Shared ReadOnly LINK_RUNNING_COLOR As String = "#FFDBFFDB"
    Public Shared ReadOnly LINK_RUNNING_BACKGROUND_COLOR As String = "#FF8AFF8A"
    Public Shared ReadOnly LINK_RUNNING_ACCENT_COLOR As String = "#FF4EE64E"
    Public Shared ReadOnly LINK_RUNNING_LIST_BOX_COLOR As String = "#FF00FF7F"

    Public Sub New(backingLink As BaseCueLink, parentVm As CueVM, childVm As CueVM)
        _authProvider = parentVm.AuthProvider
        _backingLink = backingLink
        Me.ParentCueViewModel = parentVm
        Me.ChildCueViewModel = childVm
        ' This runs before the resource colours are read and before the gradient stops exist, so
        ' it sets only the accent colour: until CreateGradientBrush has run, ChangeBackgroundColor
        ' and StartAnimatedBackground leave the brush alone.
        Call UpdateStatusProperties()

        ' A LinkStatus change on the link, or an AllLinksEnabled change on the global singleton,
        ' repaints this link. Both handlers filter by property name.
        AddHandler _backingLink.PropertyChanged, AddressOf HandelBackingLinkPropertyChanged
        AddHandler SharedGlobalCueLink.Instance.PropertyChanged, AddressOf HandleGlobalCueLinkPropertyChanged
        AddHandler ParentCueViewModel.BackingCue.PropertyChanged, AddressOf HandleParentCuePropertyChanged
        AddHandler ChildCueViewModel.BackingCue.PropertyChanged, AddressOf HandleChildCuePropertyChanged


        ' FindResource throws if a key is missing, so every key used here has to be defined in the
        ' application resources.
        If App.Current IsNot Nothing Then
            _idleBackgroundColor = App.Current.FindResource("SHBackgroundColor")
            _loadedBackgroundColor = App.Current.FindResource("IsLoadedLinkStartingInnerBackgroundColor")
            _runningBackgroundColor = App.Current.FindResource("IsRunningLinkInnerBackgroundColor")
            _inactiveBackgroundColor = App.Current.FindResource("IsInactiveLinkInnerBackgroundColor")
            _idleForegroundBrush = App.Current.FindResource("CueLinkForegroundBrush")
            _loadedForegroundBrush = App.Current.FindResource("CueLinkForegroundBrush")
            _runningForegroundBrush = App.Current.FindResource("CueLinkForegroundBrush")
            _inactiveForegroundBrush = App.Current.FindResource("DisabledCueLinkForegroundBrush")
        End If

        ' This runs after the resource colours are read so the four stops start with the idle
        ' background colour instead of a default one.
        Call CreateGradientBrush()
        ' The status colours are applied to the new brush once the dispatcher runs this, after the
        ' subclass constructor has set the fields that GetLinkTime reads.
        GetADispatcher().BeginInvoke(New Action(AddressOf UpdateStatusProperties))
    End Sub

    Public ReadOnly Property BackingLink() As BaseCueLink
        Get
            Return _backingLink
        End Get
    End Property

    Public Property ParentCueViewModel As CueVM
        Get
            Return _parentCueViewModel
        End Get

        Set
            _parentCueViewModel = Value
            Call NotifyPropertyChanged("ParentCueViewModel")
        End Set
    End Property

    Public Property ChildCueViewModel As CueVM
        Get
            Return _childCueViewModel
        End Get
        Set(value As CueVM)
            _childCueViewModel = value
            Call NotifyPropertyChanged("ChildCueViewModel")
        End Set
    End Property


    Public ReadOnly Property IsActive As Boolean
        Get
            Return _backingLink.IsActive
        End Get
    End Property

    ''' <summary>
    ''' Both offsets start at 1.0 and can be overridden by subclasses. Their setters raise a
    ''' notification on every assignment.
    ''' </summary>
    Protected _startingBackgroundOffset As Double = 1.0
    Public Overridable Property StartingBackgroundOffset As Double
        Get
            Return _startingBackgroundOffset
        End Get
        Set(value As Double)
            _startingBackgroundOffset = value
            Call NotifyPropertyChanged("StartingBackgroundOffset")
        End Set
    End Property

    Protected _endingBackgroundOffset As Double = 1.0
    Public Overridable Property EndingBackgroundOffset As Double
        Get
            Return _endingBackgroundOffset
        End Get
        Set(value As Double)
            _endingBackgroundOffset = value
            Call NotifyPropertyChanged("EndingBackgroundOffset")
        End Set
    End Property


    ''' <summary>
    ''' Precedence decides the result: a disabled global switch wins over everything, then Running,
    ''' then Loaded. Any other backing status maps to Idle. For example, AllLinksEnabled False with
    ''' a Running link gives Inactive.
    ''' </summary>
    Public ReadOnly Property LinkStatus As CueLinkStatus
        Get
            If Not SharedGlobalCueLink.Instance.AllLinksEnabled Then Return CueLinkStatus.Inactive
            If Me.BackingLink.LinkStatus = CueLinkStatus.Running Then Return CueLinkStatus.Running
            If Me.BackingLink.LinkStatus = CueLinkStatus.Loaded Then Return CueLinkStatus.Loaded
            Return CueLinkStatus.Idle
        End Get
    End Property


    Private _linkAccentColor As String
    Public ReadOnly Property LinkAccentColor As String
        Get
            Return _linkAccentColor
        End Get
    End Property

    ''' <summary>
    ''' The setter notifies only on a real change, and it also notifies LinkErrorVisibility because
    ''' that value is derived from this one. While True, SetLoadedColors and SetRunningColors return
    ''' early and leave the previous colours in place.
    ''' </summary>
    Private _linkError As Boolean = False
    Public Property LinkError() As Boolean
        Get
            Return _linkError
        End Get
        Set(ByVal value As Boolean)
            If _linkError <> value Then
                _linkError = value
                Call NotifyPropertyChanged("LinkError")
                Call NotifyPropertyChanged("LinkErrorVisibility")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Hidden, not Collapsed, so the error indicator keeps its layout space when it isn't shown.
    ''' </summary>
    Public ReadOnly Property LinkErrorVisibility() As System.Windows.Visibility
        Get
            If LinkError Then
                Return Windows.Visibility.Visible
            Else
                Return Windows.Visibility.Hidden
            End If
        End Get
    End Property

    Private ReadOnly _authProvider As IAuthorizationProvider

    Public ReadOnly Property AuthProvider As IAuthorizationProvider
        Get
            Return _authProvider
        End Get
    End Property

    ''' <summary>
    ''' The inactive, idle and running setters pass the same colour as both start and end, which
    ''' gives a solid fill with no visible edge.
    ''' </summary>
    Public Sub SetInactiveColors()
        _linkAccentColor = LINK_INACTIVE_ACCENT_COLOR
        Call NotifyPropertyChanged("LinkAccentColor")
        Call ChangeBackgroundColor(_inactiveBackgroundColor, _inactiveBackgroundColor)
    End Sub

    Public Sub SetIdleColors()
        _linkAccentColor = LINK_IDLE_ACCENT_COLOR
        Call NotifyPropertyChanged("LinkAccentColor")
        Call ChangeBackgroundColor(_idleBackgroundColor, _idleBackgroundColor)
    End Sub

    ''' <summary>
    ''' Loaded is the only state that animates. StartAnimatedBackground sweeps the loaded colour
    ''' across the idle colour.
    ''' </summary>
    Public Sub SetLoadedColors()
        If Me.LinkError Then Exit Sub
        _linkAccentColor = LINK_LOADED_ACCENT_COLOR
        Call NotifyPropertyChanged("LinkAccentColor")

        Call StartAnimatedBackground()
    End Sub

    Public Sub SetRunningColors()
        If Me.LinkError Then Exit Sub
        _linkAccentColor = LINK_RUNNING_ACCENT_COLOR
        Call NotifyPropertyChanged("LinkAccentColor")
        Call ChangeBackgroundColor(_runningBackgroundColor, _runningBackgroundColor)
    End Sub

    ''' <summary>
    ''' Editing pairs the inactive accent with the idle background.
    ''' </summary>
    Public Sub SetEditingColors()
        _linkAccentColor = LINK_INACTIVE_ACCENT_COLOR
        Call ChangeBackgroundColor(_idleBackgroundColor, _idleBackgroundColor)
        Call NotifyPropertyChanged("LinkAccentColor")
    End Sub

    ''' <summary>
    ''' ToList iterates over a snapshot, so a change to the parent's ChildCueLinks during the loop
    ''' does not break the enumeration.
    ''' </summary>
    Public Sub SetSiblingsColorsToInactive()
        For Each blvm In ParentCueViewModel.ChildCueLinks.ToList
            blvm.SetInactiveColors()
        Next
    End Sub

    Public Sub UpdateSiblingsColors()
        For Each blvm In ParentCueViewModel.ChildCueLinks.ToList
            blvm.UpdateStatusProperties()
        Next
    End Sub


    ''' <summary>
    ''' LinkStatus is worked out again for each check, and it returns one of four values, so one
    ''' branch runs per read. The LinkStatus notification comes after the colours have been applied.
    ''' </summary>
    Public Sub UpdateStatusProperties()
        ActivityLog.Instance.LogInfo("#################", $"Status of {Me} is {LinkStatus}")
        If LinkStatus = CueLinkStatus.Idle Then
            Call SetIdleColors()
        End If
        If LinkStatus = CueLinkStatus.Inactive Then
            Call SetInactiveColors()
        End If
        If LinkStatus = CueLinkStatus.Loaded Then
            Call SetLoadedColors()
        End If
        If LinkStatus = CueLinkStatus.Running Then
            Call SetRunningColors()
        End If
        Call NotifyPropertyChanged("LinkStatus")
    End Sub


    Private Sub HandelBackingLinkPropertyChanged(ByVal sender As Object, ByVal e As System.ComponentModel.PropertyChangedEventArgs)
        If e.PropertyName = "LinkStatus" Then
            Call UpdateStatusProperties()
        End If
    End Sub

    Private Sub HandleGlobalCueLinkPropertyChanged(ByVal sender As Object, ByVal e As System.ComponentModel.PropertyChangedEventArgs)
        If e.PropertyName = "AllLinksEnabled" Then
            Call UpdateStatusProperties()
        End If
    End Sub

    Private Sub HandleParentCuePropertyChanged(ByVal sender As Object, ByVal e As System.ComponentModel.PropertyChangedEventArgs)
        If e.PropertyName = "Status" Then
        End If
    End Sub

    Private Sub HandleChildCuePropertyChanged(ByVal sender As Object, ByVal e As System.ComponentModel.PropertyChangedEventArgs)
    End Sub

    ''' <summary>
    ''' With zero seconds the storyboard jumps straight to its end, so the loaded colour fills the
    ''' brush at once.
    ''' </summary>
    Protected Overridable Function GetLinkTime() As Double
        Return 0D
    End Function

    ''' <summary>
    ''' An auto-property, so changes are announced by manual NotifyPropertyChanged calls after the
    ''' brush is assigned or its stops change.
    ''' </summary>
    Public Property LinkBackgroundBrush As Media.Brush

    ''' <summary>
    ''' This stays Nothing until CreateGradientBrush runs, and StartAnimatedBackground checks it to
    ''' skip animating before then.
    ''' </summary>
    Private _backgroundAnimation As Storyboard

    Private _gradientBrush As Media.LinearGradientBrush

    Private _stop1 As Media.GradientStop
    Private _stop2 As Media.GradientStop
    Private _stop3 As Media.GradientStop
    Private _stop4 As Media.GradientStop

    ''' <summary>
    ''' Each name is "s" plus a GUID with the hyphens removed. That makes it a valid name that
    ''' starts with a letter and is unique per instance, so many link view models can register stops
    ''' on the same window without RegisterName rejecting a duplicate.
    ''' </summary>
    Private _stop2Name As String
    Private _stop3Name As String

    Private _offsetAnimation1 As DoubleAnimation
    Private _offsetAnimation2 As DoubleAnimation

    ''' <summary>
    ''' Builds two colour regions: stops 1 and 2 share one colour and stops 3 and 4 share the other.
    ''' The edge between the regions is wherever stops 2 and 3 sit, and the stops start at 0 and 1.
    ''' </summary>
    Public Sub CreateGradientBrush()
        _backgroundAnimation = New Storyboard
        _gradientBrush = New System.Windows.Media.LinearGradientBrush
        _stop1 = New Media.GradientStop(_idleBackgroundColor, 0.0)
        _stop2 = New Media.GradientStop(_idleBackgroundColor, 0.0)
        _stop3 = New Media.GradientStop(_idleBackgroundColor, 1.0)
        _stop4 = New Media.GradientStop(_idleBackgroundColor, 1.0)


        _stop2Name = "s" & Replace(Guid.NewGuid.ToString, "-", "")
        _stop3Name = "s" & Replace(Guid.NewGuid.ToString, "-", "")

        ' The storyboard finds its targets by name in the main window's name scope. Without
        ' App.Current nothing is registered, and StartAnimatedBackground skips Begin for the same
        ' reason.
        If App.Current IsNot Nothing Then
            App.Current.MainWindow.RegisterName(_stop2Name, _stop2)
            App.Current.MainWindow.RegisterName(_stop3Name, _stop3)
        End If

        _gradientBrush.GradientStops.Add(_stop1)
        _gradientBrush.GradientStops.Add(_stop2)
        _gradientBrush.GradientStops.Add(_stop3)
        _gradientBrush.GradientStops.Add(_stop4)

        ' Both animations run the target offset from 0 to 1. The zero duration here is only a
        ' placeholder until StartAnimatedBackground sets the real one.
        _offsetAnimation1 = New DoubleAnimation()
        _offsetAnimation1.From = 0.0
        _offsetAnimation1.To = 1.0
        _offsetAnimation1.Duration = TimeSpan.FromSeconds(0.0)
        Storyboard.SetTargetName(_offsetAnimation1, _stop2Name)
        Storyboard.SetTargetProperty(_offsetAnimation1, New PropertyPath(Media.GradientStop.OffsetProperty))

        _offsetAnimation2 = New DoubleAnimation()
        _offsetAnimation2.From = 0.0
        _offsetAnimation2.To = 1.0
        _offsetAnimation2.Duration = TimeSpan.FromSeconds(0.0)
        Storyboard.SetTargetName(_offsetAnimation2, _stop3Name)
        Storyboard.SetTargetProperty(_offsetAnimation2, New PropertyPath(Media.GradientStop.OffsetProperty))

        _backgroundAnimation.Children.Add(_offsetAnimation1)
        _backgroundAnimation.Children.Add(_offsetAnimation2)

        Me.LinkBackgroundBrush = _gradientBrush
        Call NotifyPropertyChanged("LinkBackgroundBrush")

    End Sub

    ''' <summary>
    ''' Runs synchronously on the dispatcher. It first colours stops 1 and 2 loaded and stops 3 and
    ''' 4 idle, then sets both durations and begins the storyboard, which restarts it on each call.
    ''' Example: a link time of 4.5 moves both middle stops from 0 to 1 over 4.5 seconds, so the
    ''' loaded region grows until it covers the brush. A negative link time is clamped to 0.
    ''' </summary>
    Protected Overridable Sub StartAnimatedBackground()
        If _backgroundAnimation Is Nothing Then Exit Sub
        GetADispatcher().Invoke(Sub()
                                    ChangeBackgroundColor(_loadedBackgroundColor, _idleBackgroundColor)
                                    Dim linkTime = GetLinkTime()
                                    If linkTime < 0.0 Then linkTime = 0.0
                                    _offsetAnimation1.Duration = TimeSpan.FromSeconds(linkTime)
                                    _offsetAnimation2.Duration = TimeSpan.FromSeconds(linkTime)
                                    If App.Current IsNot Nothing Then
                                        _backgroundAnimation.Begin(App.Current.MainWindow, True)
                                    End If
                                End Sub)
    End Sub

    ''' <summary>
    ''' Stops 1 and 2 take the starting colour and stops 3 and 4 the ending colour, with the middle
    ''' pair at offset, so the default 0.5 puts a hard edge halfway. Does nothing until
    ''' CreateGradientBrush has created all four stops. Calling Invoke from the dispatcher's own
    ''' thread runs the delegate directly, which is why the nested call in StartAnimatedBackground
    ''' works.
    ''' </summary>
    Protected Sub ChangeBackgroundColor(startingColor As Media.Color, endingColor As Media.Color, Optional offset As Double = 0.5)
        If _stop1 IsNot Nothing AndAlso _stop2 IsNot Nothing AndAlso _stop3 IsNot Nothing AndAlso _stop4 IsNot Nothing Then
            GetADispatcher().Invoke(Sub()
                                        _stop1.Color = startingColor
                                        _stop2.Color = startingColor
                                        _stop3.Color = endingColor
                                        _stop4.Color = endingColor

                                        _stop2.Offset = offset
                                        _stop3.Offset = offset
                                    End Sub)
            Call NotifyPropertyChanged("LinkBackgroundBrush")
        End If

    End Sub

    ''' <summary>
    ''' Prefers the application's dispatcher so stop changes run on the UI thread. Without an
    ''' application it falls back to the calling thread's dispatcher, which is created if none
    ''' exists.
    ''' </summary>
    Protected Function GetADispatcher() As Dispatcher
        If My.Application IsNot Nothing Then
            Return My.Application.Dispatcher
        Else
            Return Dispatcher.CurrentDispatcher
        End If
    End Function
End Class

''' <summary>
''' A completion link animates its loaded state for as long as the parent cue's total time.
''' </summary>
Public Class CompletionCueLinkViewModel
    Inherits BaseCueLinkViewModel

    Private ReadOnly _backingCompletionLink As CompletionCueLink

    Public Sub New(link As CompletionCueLink, parentVm As CueVM, childVm As CueVM)
        MyBase.New(link, parentVm, childVm)
        _backingCompletionLink = link
    End Sub

    Public ReadOnly Property BackingCompletionLink As CompletionCueLink
        Get
            Return _backingCompletionLink
        End Get
    End Property

    ''' <summary>
    ''' Both temporary-value overrides are empty, so a completion link has no editable temporary
    ''' value.
    ''' </summary>
    Public Overrides Sub InitializeTemporaryValue()
    End Sub

    Public Overrides Sub UpdateFromTemporaryValue()
    End Sub

    ''' <summary>
    ''' The value is read as seconds by StartAnimatedBackground. It is read when the loaded
    ''' animation starts, so a later change to TotalTime only takes effect the next time the link
    ''' becomes loaded.
    ''' </summary>
    Protected Overrides Function GetLinkTime() As Double
        Return ParentCueViewModel.BackingCue.TotalTime
    End Function

End Class
End Namespace
