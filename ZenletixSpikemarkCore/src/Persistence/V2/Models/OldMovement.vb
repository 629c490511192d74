' Base type for movements. Every overridable member has a do-nothing or zero default, so
' subclasses override only what they support. Movements form a tree through Children and Parent,
' and a sequence through the Next_ and Previous links. A movement linked to itself marks the first
' or last end of the sequence. Run ids come from one shared, atomically incremented counter. The
' color is stored as a string that must parse as a WPF brush, and its initial value is read from
' the current user's registry.
Imports Zenletix.SpikemarkCore.Spikes
Imports ZENLETIX.Logging

Imports System.Windows.Media
Imports Microsoft.Win32

Namespace Persistence.V2.Models

    ''' <summary>
    ''' This is the base class for all kinds of movements. A movement is an action taken against
    ''' one or more stagehands. A movement has a hierarcihical aspect. A movement can be a "parent"
    ''' that contains one or more "children". Parent movements can also be children. When a parent movement
    ''' is executed, it invokes its children, and it is complete when all its children are complete. Children
    ''' are always executed simultaneously. This is the chief characteristic that groups the children together.
    ''' </summary>
    Public MustInherit Class OldMovement
        Inherits PersistableComponent
        Implements IComparable(Of OldMovement)
        Implements IMotionParameters

#Region "Member Variables"
        ''' <summary>
        ''' Shared by every movement of every subtype; it changes only through GetNextRunId, so run
        ''' ids are unique across all cues in the process.
        ''' </summary>
        Private Shared _runIdCounter As Integer

        Protected _state As MovementStateEnum = MovementStateEnum.unloaded
        Protected _id As Double
        Protected _runId As Integer
        Protected _description As String
        ''' <summary>
        ''' Sequence links exposed through Next_ and Previous. A movement whose link points to
        ''' itself is treated as first or last rather than one whose link is Nothing.
        ''' </summary>
        Protected NextOldMovement As OldMovement
        Protected PrevOldMovement As OldMovement
#End Region

#Region "Properties"

        ''' <summary>
        ''' No-op by default; subclasses such as OldCue override it to copy their own settings and
        ''' children.
        ''' </summary>
        Public Overridable Sub CopyFrom(ByVal anotherOldMovement As OldMovement)
        End Sub

        ''' <summary>
        ''' Listening to its own PropertyChanged lets a change of Previous also announce
        ''' IsFirstMovement. The color field is then replaced by the registry default, or by
        ''' DEFAULT_CUE_COLOR when that is absent.
        ''' </summary>
        Public Sub New()
            AddHandler Me.PropertyChanged, AddressOf HandleMyPropertyChanged

            _color = GetDefaultCueColor()
        End Sub

        Public Overridable Property Status As MovementStateEnum
            Get
                Return _state
            End Get
            Protected Set(ByVal value As MovementStateEnum)
                If value <> _state Then
                    _state = value
                    ActivityLog.LogInfo(Me, String.Format("Status changed to {0}", Status))
                    NotifyPropertyChanged("Status")
                End If
            End Set
        End Property

        Public Overridable Property ID() As Double
            Get
                Return _id
            End Get
            Set(ByVal value As Double)
                _id = value
            End Set
        End Property

        Public Overridable Property RunId() As Integer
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

        ''' <summary>
        ''' Timing and motion defaults report 0 and discard assignments, so aggregates over a mix of
        ''' movement kinds simply see 0 for kinds that do not move.
        ''' </summary>
        Public Overridable Property TotalTime() As Double
            Get
                Return 0
            End Get
            Set(ByVal time As Double)
                'nothing
            End Set
        End Property

        Public Overridable Property RampTime() As Double
            Get
                Return 0
            End Get
            Set(ByVal time As Double)
                ' do nothing
            End Set
        End Property

        ''' <summary>
        ''' Delegating to RampTime gives symmetric ramps to any subclass that overrides only
        ''' RampTime.
        ''' </summary>
        Public Overridable Property DecelRampTime() As Double
            Get
                Return RampTime
            End Get
            Set(ByVal time As Double)
                RampTime = time
            End Set
        End Property


        Public Overridable Property Acceleration() As Double Implements IMotionParameters.Acceleration
            Get
                Return 0
            End Get
            Set(ByVal acc As Double)
                ' do nothing
            End Set
        End Property

        ''' <summary>
        ''' Delegating to Acceleration gives symmetric acceleration to any subclass that overrides
        ''' only Acceleration.
        ''' </summary>
        Public Overridable Property Deceleration() As Double Implements IMotionParameters.Deceleration
            Get
                Return Acceleration
            End Get
            Set(ByVal value As Double)
                Acceleration = value
            End Set
        End Property

        Public Overridable Property Position() As Spike
            Get
                Return New Spike() ' default position
            End Get
            Set(ByVal value As Spike)
                'nothing
            End Set
        End Property

        Public Overridable Property Speed() As Double Implements IMotionParameters.Speed
            Get
                Return 0
            End Get
            Set(ByVal value As Double)
                'nothing
            End Set
        End Property

        ''' <summary>
        ''' OldCue subscribes to each child's Stagehand.PropertyChanged, so any movement added to a
        ''' cue must override this to return an object, not Nothing.
        ''' </summary>
        Public Overridable ReadOnly Property Stagehand() As Stagehand
            Get
                Return Nothing
            End Get
        End Property

        Public Overridable Property Description As String
            Get
                Return _description
            End Get
            Set(value As String)
                ' The change test keeps repeated assignment of the same text from marking the
                ' movement dirty.
                If (_description <> value) Then
                    _description = value
                    NotifyPropertyChanged("Description")
                    IsDirty = True
                End If
            End Set
        End Property

        ''' <summary>
        ''' HasChildren and RemoveChildrenByStagehand both dereference Children, so they need a
        ''' subclass that returns a collection.
        ''' </summary>
        Public Overridable ReadOnly Property Children() As ChildMoveCollection
            Get
                Return Nothing
            End Get
        End Property

        Public Overridable Property Owner As IMovementList
            Get
                Return Nothing
            End Get
            Set(value As IMovementList)
                ' do nothing
            End Set
        End Property

        Public Overridable ReadOnly Property Parent As OldMovement
            Get
                Return Nothing
            End Get
        End Property

        Public Overridable Property Next_ As OldMovement
            Get
                Return NextOldMovement
            End Get
            Set(value As OldMovement)
                If value IsNot NextOldMovement Then
                    NextOldMovement = value
                    NotifyPropertyChanged("Next_")
                End If
            End Set
        End Property

        Public Overridable Property Previous As OldMovement
            Get
                Return PrevOldMovement
            End Get
            Set(value As OldMovement)
                If value IsNot PrevOldMovement Then
                    PrevOldMovement = value
                    NotifyPropertyChanged("Previous")
                End If
            End Set
        End Property

        ''' <summary>
        ''' True only when Previous refers to this same object; a Previous of Nothing gives False.
        ''' </summary>
        Public ReadOnly Property IsFirstMovement As Boolean
            Get
                Return Me.Previous Is Me
            End Get
        End Property

        Public ReadOnly Property IsLastMovement As Boolean
            Get
                Return Me.Next_ Is Me
            End Get
        End Property

        Public Overridable Property TimeRemaining As Double
            Get
                ' 0.0! is a Single literal, widened to Double on return.
                Return 0.0!
            End Get
            Protected Set(value As Double)
                'nothing
            End Set
        End Property

        ''' <summary>
        ''' Fallback color used when the registry holds no preference.
        ''' </summary>
        Public Shared ReadOnly DEFAULT_CUE_COLOR As String = "#4d4d4d"

        Private _color As String = DEFAULT_CUE_COLOR
        Public Property Color As String
            Get
                Return _color
            End Get
            Set(value As String)
                ' The new string is only checked by parsing it with BrushConverter and casting the
                ' result to SolidColorBrush; the brush itself is discarded. "#ff0000" is stored,
                ' marks the movement dirty and is notified. A string that fails to parse or cast
                ' is logged and leaves the old color in place. Setting the current value again
                ' does nothing.
                If value <> _color Then
                    Try
                        Dim color_converter As BrushConverter = New BrushConverter()
                        Dim color_value As SolidColorBrush = CType(color_converter.ConvertFromString(value), SolidColorBrush)

                    Catch ex As Exception
                        ActivityLog.LogError(Me, String.Format("Invalid color string {0}", value))
                        Return
                    End Try

                    ' value parses
                    _color = value
                    IsDirty = True
                    NotifyPropertyChanged("Color")
                End If
            End Set
        End Property

        Public ReadOnly Property HasChildren() As Boolean
            Get
                Return Me.Children.Count > 0
            End Get
        End Property

        ''' <summary>
        ''' Reads the default cue color from a read-only current-user registry key. A missing value
        ''' falls back through GetValue's default argument. A missing key makes OpenSubKey return
        ''' Nothing, and the resulting NullReferenceException is caught to return DEFAULT_CUE_COLOR.
        ''' </summary>
        Private Function GetDefaultCueColor() As String
            Try
                Dim update_key As RegistryKey = Registry.CurrentUser.OpenSubKey(Authorization.REGISTRY_PATH, False)
                Dim result As String = CStr(update_key.GetValue(Authorization.DEFAULT_CUE_COLOR_REGISTER_NAME, DEFAULT_CUE_COLOR))
                update_key.Close()
                Return result
            Catch ex As NullReferenceException
                Return DEFAULT_CUE_COLOR
            End Try
        End Function

#End Region

        Public Overridable Function GetTotalTimeFromCurrentPosition() As Double
            Return 0
        End Function

        Public Overridable Sub UpdateTimeRemaining()
            'nothing
        End Sub

        Public Overridable Sub PreviousMovementChanged()
            'nothing
        End Sub

        Public Overridable Sub Add(ByVal oldMovement As OldMovement)
            'nothing
        End Sub

        Public Overridable Sub Remove(ByVal oldMovement As OldMovement)
            'nothing
        End Sub

        Public Overridable Sub SetDuration(ByVal aRampTime As Double, ByVal dRampTime As Double, ByVal toteTime As Double)
            'nothing
        End Sub

        Public Overridable Sub Load()
            ' do nothing
        End Sub

        Public Overridable Sub UnLoad()
            'nothing
        End Sub

        Public Overridable Sub Run()
            'nothing
        End Sub

        Public Overridable Sub ParentIDChanged()
            'nothing
        End Sub

        ''' <summary>
        ''' Orders movements by ascending ID, so sorting cues puts 1, 1.5, 2 in that order.
        ''' </summary>
        Public Function CompareTo(other As OldMovement) As Integer Implements IComparable(Of OldMovement).CompareTo
            Return Me.ID.CompareTo(other.ID)
        End Function

        Public Sub RemoveChildrenByStagehand(s As Stagehand)
            ' Iterating a ToList snapshot lets children be removed during the loop. Matching is by
            ' reference, so only children bound to that exact stagehand object are removed.
            For Each mov As OldMovement In Me.Children.ToList
                If mov.Stagehand Is s Then Me.Children.Remove(mov)
            Next
            NotifyPropertyChanged("HasChildren")
        End Sub

        ''' <summary>
        ''' Interlocked.Increment makes concurrent callers each get a distinct value; the first call
        ''' in a process returns 1.
        ''' </summary>
        Public Shared Function GetNextRunId() As Integer
            Return Threading.Interlocked.Increment(_runIdCounter)
        End Function

        Protected Sub HandleMyPropertyChanged(ByVal sender As Object, ByVal e As System.ComponentModel.PropertyChangedEventArgs)
            ' Keeps IsFirstMovement in step, because it is derived from Previous and has no setter
            ' of its own to raise the notice.
            If e.PropertyName = "Previous" Then NotifyPropertyChanged("IsFirstMovement")
        End Sub
    End Class

End Namespace
