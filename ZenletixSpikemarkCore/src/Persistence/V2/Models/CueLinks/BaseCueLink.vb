' Base for links that make one cue, the child, load and run in response to another, the parent.
' Subclasses decide when the parent has triggered and call Execute, which loads the child and arms
' the link. ChildCuePropertyChanged then watches the child's Status and runs it once it reports
' loaded, provided the parent is still running, complete or unloaded. LinkStatus tracks this for
' display, a shared flag can disable every link at once, and equality is by parent and child cue
' IDs.
Imports System.ComponentModel
Imports ZENLETIX.Logging

Namespace Persistence.V2.Models.CueLinks

    Public MustInherit Class BaseCueLink
        Inherits PersistableComponent
        Implements IEquatable(Of BaseCueLink)

        Protected _parentOldCue As OldCue
        Protected _childOldCue As OldCue
        ''' <summary>
        ''' Cleared by a subclass's Deactivate; Execute refuses to act while it is False.
        ''' </summary>
        Protected _active As Boolean = True
        ''' <summary>
        ''' Set by Execute and cleared once the child's Status settles, so the child is run only
        ''' after a load that this link started.
        ''' </summary>
        Protected _readyToRun As Boolean = False
        ''' <summary>
        ''' Holds the parent's RunId from the last Execute; it is -1 before any Execute.
        ''' </summary>
        Protected _parentCueRunId As Integer = -1

        Private _linkStatus As CueLinkStatus = CueLinkStatus.Idle

        Public MustOverride Sub Deactivate()

        ''' <summary>
        ''' Shared by every link instance, so disabling it through any one link disables all of
        ''' them.
        ''' </summary>
        Protected Shared _allLinksEnabled As Boolean = True

        Public Sub New()

        End Sub

        Public Sub New(parentOldCue As OldCue, childOldCue As OldCue)

            ' Is compares references, so two Nothing cues also count as the same and throw.
            If childOldCue Is parentOldCue Then
                Throw New Exception("Parent cue and child cue cannot be the same.")
            End If

            _childOldCue = childOldCue
            _parentOldCue = parentOldCue

            ' This handler keeps the link informed of the child's Status; the ChildOldCue setter
            ' moves it when the child is replaced.
            AddHandler _childOldCue.PropertyChanged, AddressOf Me.ChildCuePropertyChanged

        End Sub

        Public Property AllLinksEnabled() As Boolean
            Get
                Return _allLinksEnabled
            End Get
            Set(value As Boolean)
                ' Only this instance's LinkStatus and PropertyChanged change here. Other links
                ' learn of the new value through their own handlers, such as CompletionCueLink's
                ' listener on SharedGlobalCueLink.Instance.
                If value <> _allLinksEnabled Then
                    _allLinksEnabled = value
                    If _allLinksEnabled Then
                        LinkStatus = CueLinkStatus.Idle
                        ActivityLog.LogInfo("BaseCeLink", "All links are enabled")
                    Else
                        LinkStatus = CueLinkStatus.Inactive
                        ActivityLog.LogInfo("BaseCeLink", "All links are disabled, no links will execute until re-enabled and parent cues re-run.")
                    End If
                    NotifyPropertyChanged("AllLinksEnabled")
                End If
            End Set
        End Property

        Public Overridable Property ParentOldCue As OldCue
            Get
                Return _parentOldCue
            End Get
            Set(value As OldCue)
                ' The base setter always throws; CompletionCueLink overrides it so the parent's
                ' handler moves along with the cue.
                Throw New NotImplementedException("AbstractCueLink cannot set ParentCue")
            End Set
        End Property

        Public Overridable Property ChildOldCue As OldCue
            Get
                Return _childOldCue
            End Get
            Set(value As OldCue)
                If value Is _parentOldCue Then
                    Throw New Exception("Parent cue and child cue cannot be the same.")
                End If
                ' Assigning the current child does nothing. Otherwise the handler moves from the
                ' old cue to the new one before the change is announced and the link is marked
                ' dirty.
                If value IsNot _childOldCue Then
                    If _childOldCue IsNot Nothing Then
                        RemoveHandler _childOldCue.PropertyChanged, AddressOf Me.ChildCuePropertyChanged
                    End If
                    _childOldCue = value
                    AddHandler _childOldCue.PropertyChanged, AddressOf Me.ChildCuePropertyChanged
                    Me.NotifyPropertyChanged("ChildCue")
                    IsDirty = True
                End If
            End Set
        End Property

        ''' <summary>
        ''' Defaults to completion; subclasses return their own type, which BaseCueLinkDataMapper
        ''' uses to choose a sub-mapper.
        ''' </summary>
        Public Overridable ReadOnly Property LinkType As CueLinkType
            Get
                Return CueLinkType.completion
            End Get
        End Property

        Public ReadOnly Property IsActive() As Boolean
            Get
                Return _active
            End Get
        End Property

        Public Property LinkStatus() As CueLinkStatus
            Get
                Return _linkStatus
            End Get
            Protected Set(ByVal value As CueLinkStatus)
                ' PropertyChanged is raised only on an actual change, so setting the same status
                ' again sends no notification.
                If _linkStatus <> value Then
                    _linkStatus = value
                    Me.NotifyPropertyChanged("LinkStatus")
                End If
            End Set
        End Property

        ''' <summary>
        ''' Attempts to execute this cue
        ''' </summary>
        Protected Sub Execute()
            If _active And Me.AllLinksEnabled Then
                ActivityLog.LogInfo(Me, "Loading.")
                ' The link is armed before Load so that a Status change the child raises during or
                ' after loading finds _readyToRun already set.
                _readyToRun = True
                _parentCueRunId = Me.ParentOldCue.RunId
                Me.LinkStatus = CueLinkStatus.Running
                Me.ChildOldCue.Load()
            Else
                ActivityLog.LogWarn(Me, "Received Execute while deactivated.")
            End If
        End Sub

        ''' <summary>
        ''' If the child cue completes then CUESTBY cue, attempt to execute this cue
        ''' </summary>
        Protected Sub ChildCuePropertyChanged(sender As Object, e As PropertyChangedEventArgs)
            ' Only Status changes matter, and the checks run in order, so with links disabled the
            ' change is just logged.
            If e.PropertyName.Equals("Status") Then
                If Not Me.AllLinksEnabled Then
                    ActivityLog.LogInfo(Me, "Link aborted because all links are disabled.")
                ElseIf _readyToRun Then
                    If Me.ChildOldCue.Status = MovementStateEnum.loaded Then
                        _readyToRun = False
                        ' The parent's state is checked again at run time; a parent now in any
                        ' other state, such as faulted, stops the run and returns the link to
                        ' Idle.
                        If _parentOldCue.Status = MovementStateEnum.running Or
                                _parentOldCue.Status = MovementStateEnum.complete Or
                                _parentOldCue.Status = MovementStateEnum.unloaded Then
                            ActivityLog.LogInfo(Me, "Executing cue.")
                            Me.LinkStatus = CueLinkStatus.Running
                            Me.ChildOldCue.Run()
                        Else
                            Me.LinkStatus = CueLinkStatus.Idle
                            ActivityLog.LogWarn(Me, String.Format("Could not execute cue because parent Cue #{0} status was not running, complete, or unloaded.", _parentOldCue.ID))
                        End If
                    ElseIf Me.ChildOldCue.Status = MovementStateEnum.complete Then
                        _readyToRun = False
                        Me.LinkStatus = CueLinkStatus.Idle
                        ActivityLog.LogWarn(Me, String.Format("Could not execute because child Cue #{0} was complete.", _childOldCue.ID))
                    ElseIf Me.ChildOldCue.Status = MovementStateEnum.faulted Then
                        _readyToRun = False
                        Me.LinkStatus = CueLinkStatus.Idle
                        ActivityLog.LogWarn(Me, String.Format("Could not execute because child Cue #{0} was faulted.", _childOldCue.ID))
                    ElseIf Me.ChildOldCue.Status = MovementStateEnum.unloaded Then
                        _readyToRun = False
                        Me.LinkStatus = CueLinkStatus.Idle
                        ActivityLog.LogWarn(Me, String.Format("Could not execute because child Cue #{0} was unloaded.", _childOldCue.ID))
                    ElseIf Me.ChildOldCue.Status = MovementStateEnum.running Then
                        _readyToRun = False
                        Me.LinkStatus = CueLinkStatus.Idle
                        ActivityLog.LogWarn(Me, String.Format("Could not execute because child Cue #{0} was already running.", _childOldCue.ID))
                    ElseIf Me.ChildOldCue.Status = MovementStateEnum.partiallyLoaded Then
                        Me.LinkStatus = CueLinkStatus.Idle
                        ActivityLog.LogInfo(Me, String.Format("Could not execute yet because child Cue #{0} was only partially loaded. Linked cues need to be fully loaded to execute.", _childOldCue.ID))
                    End If
                ElseIf Not (Me.ChildOldCue.Status = MovementStateEnum.running Or Me.ChildOldCue.Status = MovementStateEnum.loaded Or Me.ChildOldCue.Status = MovementStateEnum.partiallyLoaded) AndAlso Me.LinkStatus <> CueLinkStatus.Loaded Then
                    Me.LinkStatus = CueLinkStatus.Idle
                End If
            End If
        End Sub

        ''' <summary>
        ''' Returns a string that represents the current Object.
        ''' </summary>
        ''' <returns>
        ''' A string that represents the current Object.
        ''' </returns>
        ''' <remarks></remarks>
        Public Overrides Function ToString() As String
            Return "Link child Cue #" & Me.ChildOldCue.ID & " to parent Cue #" & Me.ParentOldCue.ID
        End Function

        Public Overloads Function Equals(ByVal other As BaseCueLink) As Boolean Implements IEquatable(Of BaseCueLink).Equals

            If other Is Nothing Then
                Return False
            End If

            If other Is Me Then Return True

            ' Both IDs must match within the 0.001 passed to Doubles.AreEqual; And evaluates both
            ' sides.
            Return Doubles.AreEqual(Me._parentOldCue.ID, other.ParentOldCue.ID, 0.001) And Doubles.AreEqual(Me._childOldCue.ID, other.ChildOldCue.ID, 0.001)

        End Function

        ' override object.Equals
        Public NotOverridable Overrides Function Equals(ByVal obj As Object) As Boolean

            ' Nothing, or an object that is not a link, yields False.
            Dim castObj As BaseCueLink = TryCast(obj, BaseCueLink)
            If castObj IsNot Nothing Then
                Return Me.Equals(castObj)
            End If

            Return False

        End Function


        Public Shared Operator =(ByVal left As BaseCueLink, ByVal right As BaseCueLink) As Boolean
            ' Object.Equals handles Nothing on either side before calling the overridden Equals,
            ' so two Nothing links compare equal.
            Return Object.Equals(left, right)
        End Operator


        Public Shared Operator <>(ByVal left As BaseCueLink, ByVal right As BaseCueLink) As Boolean
            Return Not (left = right)
        End Operator

    End Class
End Namespace
