Imports System.Threading

Namespace FxActions
    ''' <summary>
    ''' Base of the Fx input actions that act on one stagehand. An input change counts only once it
    ''' has held for DebounceSeconds; then ActivatedAction or DeactivatedAction runs. With no
    ''' debounce time the action runs at once on the caller's thread.
    ''' </summary>
    Public MustInherit Class AbstractStagehandFxAction
        Inherits PersistableComponent
        Implements IFXAction

        Protected _stagehand As Stagehand
        Private _debounceSeconds As Double = 0
        Private _inputActive As Boolean = False
        Private _debounceTimer As Timer
        Private _pendingChange As Object
        Private ReadOnly _debounceLock As New Object

        Public Sub New()
        End Sub

        Public Sub New(ByVal stagehand As Stagehand)
            _stagehand = stagehand
        End Sub

        ''' <summary>
        ''' Runs once an activation of the input has held for the debounce time.
        ''' </summary>
        Protected MustOverride Sub ActivatedAction()

        ''' <summary>
        ''' Runs once a deactivation of the input has held for the debounce time.
        ''' </summary>
        Protected MustOverride Sub DeactivatedAction()

        ''' <summary>
        ''' The stagehand this action works on.
        ''' </summary>
        Public Overridable Property Stagehand As Stagehand
            Get
                Return _stagehand
            End Get
            Set(ByVal value As Stagehand)
                If value IsNot _stagehand Then
                    _stagehand = value
                    NotifyPropertyChanged("Stagehand")
                    IsDirty = True
                End If
            End Set
        End Property

        Public Property DebounceSeconds As Double Implements IFXAction.DebounceSeconds
            Get
                Return _debounceSeconds
            End Get
            Set(ByVal value As Double)
                If value <> _debounceSeconds Then
                    _debounceSeconds = value
                    NotifyPropertyChanged("DebounceSeconds")
                    IsDirty = True
                End If
            End Set
        End Property

        Public Sub InputActivated() Implements IFXAction.InputActivated
            Debounce(True)
        End Sub

        Public Sub InputDeactivated() Implements IFXAction.InputDeactivated
            Debounce(False)
        End Sub

        ''' <summary>
        ''' A new change cancels a change still waiting, so of quick flips only the last one fires,
        ''' once it has held for the debounce time.
        ''' </summary>
        Private Sub Debounce(ByVal active As Boolean)
            SyncLock _debounceLock
                _inputActive = active
                If _debounceTimer IsNot Nothing Then
                    _debounceTimer.Dispose()
                    _debounceTimer = Nothing
                End If
                _pendingChange = New Object
                If _debounceSeconds > 0 Then
                    _debounceTimer = New Timer(AddressOf DebounceElapsed, _pendingChange, CInt(_debounceSeconds * 1000), Timeout.Infinite)
                    Return
                End If
            End SyncLock
            RunAction(active)
        End Sub

        Private Sub DebounceElapsed(ByVal change As Object)
            Dim active As Boolean
            SyncLock _debounceLock
                If change IsNot _pendingChange Then
                    Return
                End If
                active = _inputActive
                If _debounceTimer IsNot Nothing Then
                    _debounceTimer.Dispose()
                    _debounceTimer = Nothing
                End If
            End SyncLock
            RunAction(active)
        End Sub

        Private Sub RunAction(ByVal active As Boolean)
            If active Then
                ActivatedAction()
            Else
                DeactivatedAction()
            End If
        End Sub

    End Class
End Namespace
