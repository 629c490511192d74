' Defines the shared behaviour of a link that makes a child cue run after its parent cue. A
' subclass detects its trigger and calls Execute, which records the parent's run number, marks the
' link ready and asks the child cue to load. ChildCuePropertyChanged then watches the child's
' Status. Once the child reports loaded while the parent is running, complete or unloaded, it runs
' the child; any other outcome clears the ready flag and returns the link to Idle. One shared
' flag, AllLinksEnabled, gates both steps for every link at once, and equality depends only on the
' parent and child cue IDs.
Imports System.ComponentModel

Namespace CueLinks
    Public MustInherit Class BaseCueLink
        Inherits PersistableComponent
        Implements IEquatable(Of BaseCueLink)

        Protected _parentCue As Cue
        Protected _childCue As Cue
        ''' <summary>
        ''' Cleared by each subclass's Deactivate; once False, Execute only logs a warning instead
        ''' of loading the child.
        ''' </summary>
        Protected _active As Boolean = True
        ''' <summary>
        ''' True from Execute until the child's next decisive Status change; it stays True through
        ''' partiallyLoaded so that a later loaded status can still start the child.
        ''' </summary>
        Protected _readyToRun As Boolean = False
        ''' <summary>
        ''' Holds the parent's RunId at the last Execute, and -1 before any; subclasses compare it
        ''' with the current RunId so a link fires at most once per parent run.
        ''' </summary>
        Protected _parentCueRunId As Integer = -1
        Private _linkStatus As CueLinkStatus = CueLinkStatus.Idle
        ''' <summary>
        ''' Shared by all link instances, so a change made through any link affects every link;
        ''' subclasses learn of changes by listening to SharedGlobalCueLink.Instance.
        ''' </summary>
        Protected Shared _allLinksEnabled As Boolean = True

        ''' <summary>
        ''' Leaves both cues Nothing; SharedGlobalCueLink relies on this to build its instance
        ''' without cues.
        ''' </summary>
        Public Sub New()
        End Sub

        ''' <summary>
        ''' Creates a link from the parent cue (required input) to the child cue (also a required input).
        ''' A child cue's delay lists should not be modified when it has a link to the parent.  Control cues should be used to change delays
        ''' at run time.
        ''' </summary>
        Public Sub New(ByVal parentCue As Cue, ByVal childCue As Cue)
            ' This is a reference comparison only, so two distinct cue objects with the same ID
            ' pass; childCue must not be Nothing because the handler is attached to it below.
            If childCue Is parentCue Then
                Throw New Exception("Parent cue and child cue cannot be the same.")
            Else
                _childCue = childCue
                _parentCue = parentCue
                AddHandler _childCue.PropertyChanged, AddressOf ChildCuePropertyChanged
            End If
        End Sub

        ''' <summary>
        ''' Reads and writes the shared flag but changes LinkStatus and raises AllLinksEnabled only
        ''' on the instance it is called on, so other links hear of a change only through the global
        ''' instance's event.
        ''' </summary>
        Public Property AllLinksEnabled As Boolean
            Get
                Return _allLinksEnabled
            End Get
            Set(ByVal value As Boolean)
                If value <> _allLinksEnabled Then
                    _allLinksEnabled = value
                    If _allLinksEnabled Then
                        LinkStatus = CueLinkStatus.Idle
                        ActivityLog.Instance.AddLogItem(New LogItem("BaseCueLink", "All links are enabled", TraceEventType.Information))
                    Else
                        LinkStatus = CueLinkStatus.Inactive
                        ActivityLog.Instance.AddLogItem(New LogItem("BaseCueLink", "All links are disabled, no links will execute until re-enabled and parent cues re-run.", TraceEventType.Information))
                    End If

                    NotifyPropertyChanged("AllLinksEnabled")
                End If
            End Set
        End Property

        Public Overridable Property ParentCue As Cue
            Get
                Return _parentCue
            End Get
            Set(ByVal value As Cue)
                ' Changing the parent works only where a subclass overrides this property; on the
                ' base link it always throws.
                Throw New NotImplementedException("AbstractCueLink cannot set ParentCue")
            End Set
        End Property

        Public Overridable Property ChildCue As Cue
            Get
                Return _childCue
            End Get
            Set(ByVal value As Cue)
                ' Moves the Status listener from the old child to the new one so
                ' ChildCuePropertyChanged never reacts to a cue that is no longer linked; the new
                ' value must not be Nothing.
                If value Is _parentCue Then
                    Throw New Exception("Parent cue and child cue cannot be the same.")
                Else
                    If value IsNot _childCue Then
                        If _childCue IsNot Nothing Then
                            RemoveHandler _childCue.PropertyChanged, AddressOf ChildCuePropertyChanged
                        End If
                        _childCue = value
                        AddHandler _childCue.PropertyChanged, AddressOf ChildCuePropertyChanged
                        NotifyPropertyChanged("ChildCue")
                        IsDirty = True
                    End If
                End If
            End Set
        End Property


        Public Overridable ReadOnly Property LinkType As CueLinkType
            Get
                Return CueLinkType.completion
            End Get
        End Property

        Public ReadOnly Property IsActive As Boolean
            Get
                Return _active
            End Get
        End Property

        Public Property LinkStatus As CueLinkStatus
            Get
                Return _linkStatus
            End Get
            Protected Set(value As CueLinkStatus)
                If _linkStatus <> value Then
                    _linkStatus = value
                    NotifyPropertyChanged("LinkStatus")
                End If
            End Set
        End Property

        Public MustOverride Sub Deactivate()

        Protected Sub Execute()
            ' Both the per-link active flag and the global flag must be True. _readyToRun and the
            ' run id are set before Load so that even a Status change raised during Load finds the
            ' link ready.
            If _active And AllLinksEnabled Then
                ActivityLog.Instance.AddLogItem(New LogItem(Me, "Loading.", TraceEventType.Information))
                _readyToRun = True
                _parentCueRunId = ParentCue.RunId
                LinkStatus = CueLinkStatus.Running
                ChildCue.Load()
            Else
                ActivityLog.Instance.AddLogItem(New LogItem(Me, "Received Execute while deactivated.", TraceEventType.Warning))
            End If
        End Sub

        Protected Sub ChildCuePropertyChanged(sender As Object, e As ComponentModel.PropertyChangedEventArgs)
            If e.PropertyName.Equals("Status") Then
                If Not AllLinksEnabled Then
                    ActivityLog.Instance.AddLogItem(New LogItem(Me, "Link aborted because all links are disabled.", TraceEventType.Information))
                Else
                    ' Only a link that called Execute acts on the child's status; the child
                    ' reaching loaded is the signal to start it.
                    If _readyToRun Then
                        If ChildCue.Status = MovementStateEnum.loaded Then
                            _readyToRun = False
                            ' The parent is checked when the child finishes loading, not when the
                            ' trigger fired: if the parent has since faulted, the child is left
                            ' loaded and not run.
                            If _parentCue.Status = MovementStateEnum.running Or _parentCue.Status = MovementStateEnum.complete Or _parentCue.Status = MovementStateEnum.unloaded Then
                                ActivityLog.Instance.AddLogItem(New LogItem(Me, "Executing cue.", TraceEventType.Information))
                                LinkStatus = CueLinkStatus.Running
                                ChildCue.Run()
                            Else
                                LinkStatus = CueLinkStatus.Idle
                                ActivityLog.Instance.AddLogItem(New LogItem(Me, "Could not execute cue because parent Cue #" & _parentCue.ID & " status was not running, complete, or unloaded.", TraceEventType.Warning))
                            End If
                        ElseIf ChildCue.Status = MovementStateEnum.complete Then
                            _readyToRun = False
                            LinkStatus = CueLinkStatus.Idle
                            ActivityLog.Instance.AddLogItem(New LogItem(Me, "Could not execute because child Cue #" & _childCue.ID & " was complete.", TraceEventType.Warning))
                        ElseIf ChildCue.Status = MovementStateEnum.faulted Then
                            _readyToRun = False
                            LinkStatus = CueLinkStatus.Idle
                            ActivityLog.Instance.AddLogItem(New LogItem(Me, "Could not execute because child Cue #" & _childCue.ID & " was faulted.", TraceEventType.Warning))
                        ElseIf ChildCue.Status = MovementStateEnum.unloaded Then
                            _readyToRun = False
                            LinkStatus = CueLinkStatus.Idle
                            ActivityLog.Instance.AddLogItem(New LogItem(Me, "Could not execute because child Cue #" & _childCue.ID & " was unloaded.", TraceEventType.Warning))
                        ElseIf ChildCue.Status = MovementStateEnum.running Then
                            _readyToRun = False
                            LinkStatus = CueLinkStatus.Idle
                            ActivityLog.Instance.AddLogItem(New LogItem(Me, "Could not execute because child Cue #" & _childCue.ID & " was already running.", TraceEventType.Warning))
                        ElseIf ChildCue.Status = MovementStateEnum.partiallyLoaded Then
                            LinkStatus = CueLinkStatus.Idle
                            ActivityLog.Instance.AddLogItem(New LogItem(Me, "Could not execute yet because child Cue #" & _childCue.ID & " was only partially loaded.  Linked cues need to be fully loaded to execute.", TraceEventType.Information))
                        End If
                    ElseIf ChildCue.Status <> MovementStateEnum.running And ChildCue.Status <> MovementStateEnum.loaded And ChildCue.Status <> MovementStateEnum.partiallyLoaded And LinkStatus <> CueLinkStatus.Loaded Then
                        LinkStatus = CueLinkStatus.Idle
                    End If
                End If
            End If
        End Sub

        Public Overrides Function ToString() As String
            Return "Link child Cue #" & ChildCue.ID & " to parent Cue #" & ParentCue.ID
        End Function

        ''' <summary>
        ''' Two links are equal when their parent and child IDs match within 0.001 via AreEqual,
        ''' whatever their subclass; for example an input link and a time link between the same two
        ''' cues are equal. The cues on both links must be set, since their IDs are read directly.
        ''' </summary>
        Public Overloads Function Equals(ByVal other As BaseCueLink) As Boolean Implements IEquatable(Of BaseCueLink).Equals
            If other Is Nothing Then
                Return False
            End If

            If other Is Me Then
                Return True
            End If

            Return _parentCue.ID.AreEqual(other.ParentCue.ID, 0.001) And _childCue.ID.AreEqual(other.ChildCue.ID, 0.001)
        End Function

        ''' <summary>
        ''' Non-link arguments, including Nothing, give False, because Return Nothing in a Boolean
        ''' function yields False.
        ''' </summary>
        Public NotOverridable Overrides Function Equals(ByVal obj As Object) As Boolean
            Dim cueLink As BaseCueLink = TryCast(obj, BaseCueLink)
            If cueLink IsNot Nothing Then
                Return Equals(cueLink)
            End If
            Return Nothing
        End Function

        ''' <summary>
        ''' Calls the shared Object.Equals, which is True for two Nothing operands and False when
        ''' only one is Nothing, and otherwise dispatches to the override above.
        ''' </summary>
        Public Shared Operator =(left As BaseCueLink, right As BaseCueLink) As Boolean
            Return Equals(left, right)
        End Operator

        Public Shared Operator <>(left As BaseCueLink, right As BaseCueLink) As Boolean
            Return Not left = right
        End Operator
    End Class

End Namespace
