' Defines a cue link that fires when its parent cue finishes. The two-cue constructor subscribes
' to the parent cue's PropertyChanged and to the shared global link's PropertyChanged, while the
' empty constructor subscribes to nothing. Parent Status changes drive the link: running loads it
' and complete executes it, both only while AllLinksEnabled is true. Changes to the global enable
' switch the link between Idle and Inactive. Deactivate drops these subscriptions.
Imports System.ComponentModel

Namespace CueLinks
Public Class CompletionCueLink
    Inherits BaseCueLink

    Sub New()

    End Sub

    Sub New(ByVal parentCue As Cue, ByVal childCue As Cue)

        MyBase.New(parentCue, childCue)
        AddHandler _parentCue.PropertyChanged, AddressOf CuePropertyChanged
        AddHandler SharedGlobalCueLink.Instance.PropertyChanged, AddressOf GlobalLinkChanged
    End Sub

    Public Overrides Property ParentCue As Cue
        Set(value As Cue)
            ' A cue cannot be linked to itself; this is checked before anything changes, so a
            ' rejected value leaves the link untouched.
            If value Is _childCue Then Throw New Exception("Parent cue and child cue cannot be the same.")
            If Not value Is _parentCue Then
                ' The handler moves from the old parent to the new one, so only the current
                ' parent's status drives this link.
                If Not _parentCue Is Nothing Then RemoveHandler _parentCue.PropertyChanged, AddressOf CuePropertyChanged

                _parentCue = value
                AddHandler _parentCue.PropertyChanged, AddressOf CuePropertyChanged
                NotifyPropertyChanged("ParentCue")
                IsDirty = True
            End If
        End Set
        Get
            Return MyBase.ParentCue
        End Get
    End Property

    Public Overrides ReadOnly Property LinkType As CueLinkType
        Get
            Return CueLinkType.completion
        End Get
    End Property

    Public Overrides Sub Deactivate()
        _active = False
        RemoveHandler _parentCue.PropertyChanged, AddressOf CuePropertyChanged
        RemoveHandler SharedGlobalCueLink.Instance.PropertyChanged, AddressOf GlobalLinkChanged
        RemoveHandler _childCue.PropertyChanged, AddressOf ChildCuePropertyChanged
    End Sub

    Private Sub CuePropertyChanged(ByVal sender As Object, ByVal e As PropertyChangedEventArgs)
        If e.PropertyName.Equals("Status") Then
            If _parentCue.Status = MovementStateEnum.running And AllLinksEnabled Then LinkStatus = CueLinkStatus.Loaded
            If _parentCue.Status = MovementStateEnum.complete And AllLinksEnabled Then Execute()
        End If

    End Sub

    Private Sub GlobalLinkChanged(ByVal sender As Object, ByVal e As PropertyChangedEventArgs)
        If e.PropertyName = "AllLinksEnabled" Then
            If _allLinksEnabled Then LinkStatus = CueLinkStatus.Idle
            If Not _allLinksEnabled Then LinkStatus = CueLinkStatus.Inactive
        End If
    End Sub

End Class
End Namespace
