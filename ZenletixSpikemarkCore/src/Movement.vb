' Abstract base for cue movements, holding status, ID, run ID, description, color and
' previous/next links, and raising change notifications and dirty flags when these change. Motion
' parameters, stagehand, children, owner and parent default to zero, a fresh Spike or Nothing, and
' the lifecycle methods are empty, so subclasses override whichever they support. Movements chain
' through Previous and Next_, and a movement pointing at itself marks an end of the chain. Run IDs
' come from one process-wide counter. Each new instance reads its default color from the current
' user's registry.
Imports System.Collections.Immutable
Imports System.ComponentModel
Imports System.Threading
Imports Zenletix.SpikemarkCore.Persistence
Imports Zenletix.SpikemarkCore.Spikes
Imports Microsoft.Win32
Imports Newtonsoft.Json

Public MustInherit Class Movement
    Inherits PersistableComponent
    Implements IComparable(Of Movement)
    Implements IMotionParameters

    ''' <summary>
    ''' Shared by every movement and changed only through Interlocked in GetNextRunId, so concurrent
    ''' callers each get a distinct value.
    ''' </summary>
    Private Shared _runIdCounter As Integer
    Protected _state As MovementStateEnum = MovementStateEnum.unloaded
    Protected _id As Double
    Protected _runId As Integer
    Protected _description As String
    Protected _nextMovement As Movement
    Protected _prevMovement As Movement

    ''' <summary>
    ''' Replaced in the constructor by the registry value, or by the same constant when that lookup
    ''' fails.
    ''' </summary>
    Private _color As String = DEFAULT_CUE_COLOR

    Public Sub New()
        MyBase.New()
        ' Listens to its own changes so that a change of Previous also notifies IsFirstMovement,
        ' which is derived from it.
        AddHandler PropertyChanged, AddressOf HandleMyPropertyChanged
        _color = GetDefaultCueColor()
    End Sub


    Public Shared ReadOnly DEFAULT_CUE_COLOR As String = "#4d4d4d"

    Public Overridable Property Status() As MovementStateEnum
        Get
            Return _state
        End Get
        Protected Set(ByVal value As MovementStateEnum)
            ' Only a real change logs and notifies. The log line reads Status after assignment, so
            ' it reports the new state.
            If value <> _state Then
                _state = value
                ActivityLog.Instance.AddLogItem(New LogItem(Me, "Status changed to " + Status.ToString(), TraceEventType.Information))
                NotifyPropertyChanged("Status")
            End If
        End Set
    End Property

    Public Overridable Property ID() As Double Implements IMotionParameters.ID
        Get
            Return _id
        End Get
        Set(ByVal value As Double)
            _id = value
        End Set
    End Property

    Public Overridable Property RunId() As Integer Implements IMotionParameters.RunId
        Get
            Return _runId
        End Get
        Protected Set(ByVal value As Integer)
            If value <> _runId Then
                _runId = value
                NotifyPropertyChanged("RunId")
            End If
        End Set
    End Property

    Public Shared Function GetNextRunId() As Integer
        ' Increment returns the new value, so the first call yields 1. The value wraps to
        ' Integer.MinValue after Integer.MaxValue instead of throwing.
        Return Interlocked.Increment(_runIdCounter)
    End Function

    ''' <summary>
    ''' Base motion parameters read as zero and ignore writes, so values only stick on subclasses
    ''' that override them.
    ''' </summary>
    Public Overridable Property TotalTime() As Double Implements IMotionParameters.TotalTime
        Get
            Return 0D
        End Get
        Set(ByVal value As Double)
        End Set
    End Property

    Public Overridable Property RampTime() As Double Implements IMotionParameters.RampTime
        Get
            Return 0D
        End Get
        Set(ByVal value As Double)
        End Set
    End Property

    ''' <summary>
    ''' Mirrors RampTime unless overridden, so writing the decel ramp also writes RampTime.
    ''' </summary>
    Public Overridable Property DecelRampTime() As Double Implements IMotionParameters.DecelRampTime
        Get
            Return RampTime
        End Get
        Set(ByVal value As Double)
            RampTime = value
        End Set
    End Property

    Public Overridable Property Acceleration() As Double Implements IMotionParameters.Acceleration
        Get
            Return 0D
        End Get
        Set(ByVal value As Double)
        End Set
    End Property

    ''' <summary>
    ''' Mirrors Acceleration by default; a write lands on Acceleration, which the base ignores.
    ''' </summary>
    Public Overridable Property Deceleration() As Double Implements IMotionParameters.Deceleration
        Get
            Return Acceleration
        End Get
        Set(ByVal value As Double)
            Acceleration = value
        End Set
    End Property

    ''' <summary>
    ''' Every read builds a new Spike, so edits made to the returned object are lost.
    ''' </summary>
    Public Overridable Property Position() As Spike Implements IMotionParameters.Position
        Get
            Return New Spike
        End Get
        Set(ByVal value As Spike)
        End Set
    End Property

    Public Overridable Property Speed() As Double Implements IMotionParameters.Speed
        Get
            Return 0D
        End Get
        Set(ByVal value As Double)
        End Set
    End Property

    Public Overridable ReadOnly Property Stagehand() As Stagehand
        Get
            Return Nothing
        End Get
    End Property

    Public Overridable Property Description() As String
        Get
            Return _description
        End Get
        Set(ByVal value As String)
            ' VB string comparison treats Nothing and "" as equal, so switching between them
            ' neither notifies nor marks the movement dirty.
            If _description <> value Then
                _description = value
                NotifyPropertyChanged("Description")
                IsDirty = True
            End If
        End Set
    End Property

    Public Overridable ReadOnly Property Children() As ChildMoveCollection
        Get
            Return Nothing
        End Get
    End Property
    Public Overridable Property Owner() As IMovementList
        Get
            Return Nothing
        End Get
        Set(ByVal value As IMovementList)
            'set to nothing default
        End Set
    End Property
    Public Overridable ReadOnly Property Parent() As Movement
        Get
            Return Nothing
        End Get
    End Property
    Public Overridable Property Next_() As Movement
        Get
            Return _nextMovement
        End Get
        Set(ByVal value As Movement)
            ' Compares by reference, so only assigning a different object raises the notification.
            If value IsNot _nextMovement Then
                _nextMovement = value
                NotifyPropertyChanged("Next_")
            End If
        End Set
    End Property

    Public Overridable Property Previous() As Movement
        Get
            Return _prevMovement
        End Get
        Set(ByVal value As Movement)
            If value IsNot _prevMovement Then
                _prevMovement = value
                NotifyPropertyChanged("Previous")
            End If
        End Set
    End Property


    Public ReadOnly Property IsFirstMovement() As Boolean
        Get
            ' A Nothing Previous counts as not first.
            Return Previous Is Me
        End Get
    End Property

    Public ReadOnly Property IsLastMovement() As Boolean
        Get
            ' A Nothing Next_ counts as not last.
            Return Next_ Is Me
        End Get
    End Property


    Public Overridable Property TimeRemaining() As Double 'default
        Get
            Return 0D
        End Get
        Protected Set(ByVal value As Double)

        End Set
    End Property

    Public Property Color As String
        Get
            Return _color
        End Get
        Set(value As String)
            If value <> _color Then
                ' Parsing with BrushConverter validates the string. Any failure, including a
                ' result that is not a solid brush, is logged and the old color kept.
                Try
                    'validate the value is a valid color
                    Dim test As System.Windows.Media.SolidColorBrush = CType(New System.Windows.Media.BrushConverter().ConvertFromString(value), System.Windows.Media.SolidColorBrush)
                Catch ex As Exception
                    ActivityLog.Instance.AddLogItem(New LogItem(Me, $"Invalid color string {value}", TraceEventType.Error))

                    Return
                End Try
                _color = value
                IsDirty = True
                NotifyPropertyChanged("Color")
            End If
        End Set
    End Property
    ''' <summary>
    ''' Needs Children to return a collection, which the base getter does not, so only subclasses
    ''' that override Children can use this.
    ''' </summary>
    Public ReadOnly Property HasChildren As Boolean
        Get
            Return Children.Count > 0
        End Get
    End Property

    Private Function GetDefaultCueColor() As String
        Try
            ' A missing key makes OpenSubKey return Nothing, and the GetValue call then throws
            ' NullReferenceException, which is caught below. A missing value instead yields the
            ' constant through GetValue's default.
            Dim key As RegistryKey = Registry.CurrentUser.OpenSubKey(Authorization.REGISTRY_PATH, False)
            Dim colorValue = key.GetValue(Authorization.DEFAULT_CUE_COLOR_REGISTER_NAME, DEFAULT_CUE_COLOR)
            key.Close()
            Return CStr(colorValue)
        Catch ex As NullReferenceException
            Return DEFAULT_CUE_COLOR
        End Try
    End Function

    Public Overridable Function GetTotalTimeFromCurrentPosition() As Double
        Return 0D
    End Function

    Public Overridable Sub UpdateTimeRemaining()
        'don't do anything
    End Sub

    Public Overridable Sub PreviousMovementChanged()
        'default implementtion; override if needed
    End Sub
    Public Overridable Sub Add(ByVal movement As Movement)
        'default implementation.  override if needed
    End Sub
    Public Overridable Sub Remove(ByVal movement As Movement)
    End Sub
    Public Overridable Sub SetDuration(ByVal aRampTime As Double, ByVal dRampTime As Double, ByVal toteTime As Double)
    End Sub
    Public Overridable Sub Load()
        'default implementation.  Override if needed
    End Sub
    Public Overridable Sub UnLoad()
        'no-op stub
    End Sub
    Public Overridable Sub Run()
    End Sub
    Public Overridable Sub ParentIDChanged()
    End Sub
    Public Function CompareTo(ByVal other As Movement) As Integer Implements IComparable(Of Movement).CompareTo
        ' Sorts ascending by ID, e.g. 1.5 before 2. The other movement must not be Nothing.
        Return ID.CompareTo(other.ID)
    End Function

    Public Sub RemoveChildrenByStagehand(ByVal s As Stagehand)
        ' Walks a ToList snapshot so that removing from Children during the loop is allowed.
        ' Children is typed ChildMoveCollection, so its shadowing Remove runs and detaches the
        ' removed movement from its stagehand too.
        For Each m In Children.ToList()
            If m.Stagehand Is s Then Children.Remove(m)
        Next
        ' HasChildren is computed, so it has to be notified by hand after removals.
        NotifyPropertyChanged("HasChildren")
    End Sub

    Public Overridable Sub CopyFrom(ByVal anotherMovement As Movement)

    End Sub

    Protected Sub HandleMyPropertyChanged(sender As Object, e As PropertyChangedEventArgs)
        If e.PropertyName = "Previous" Then
            NotifyPropertyChanged("IsFirstMovement")
        End If
    End Sub
End Class
