' A link that runs its child cue after its parent cue completes. Besides the child handler set up
' by BaseCueLink, it watches the parent's Status, showing Loaded while the parent runs and calling
' Execute when it completes. It also mirrors the shared enable flag into its LinkStatus.
' Deactivate undoes all three subscriptions.
Imports System.ComponentModel
Imports Zenletix.SpikemarkCore.Persistence.V2.Models

Namespace Persistence.V2.Models.CueLinks
Public Class CompletionCueLink
    Inherits BaseCueLink


    ''' <summary>
    ''' Leaves both cues Nothing and subscribes to nothing; only the two-argument constructor wires
    ''' up handlers.
    ''' </summary>
    Public Sub New()

    End Sub

    Public Sub New(parentOldCue As OldCue, childOldCue As OldCue)
        MyBase.New(parentOldCue, childOldCue)
        ' Watches the parent's Status and the shared global link flag. Deactivate removes both
        ' handlers.
        AddHandler _parentOldCue.PropertyChanged, AddressOf Me.CuePropertyChanged
        AddHandler SharedGlobalCueLink.Instance.PropertyChanged, AddressOf GlobalLinkChanged
    End Sub

    Public Overrides Property ParentOldCue As OldCue
        Get
            Return MyBase.ParentOldCue
        End Get
        Set(value As OldCue)
            If value Is _childOldCue Then
                Throw New Exception("Parent cue and child cue cannot be the same.")
            End If
            ' Same pattern as ChildOldCue in the base class: assigning the current parent does
            ' nothing. Otherwise the status handler moves to the new parent before the change is
            ' announced and the link is marked dirty.
            If value IsNot _parentOldCue Then
                If _parentOldCue IsNot Nothing Then
                    RemoveHandler _parentOldCue.PropertyChanged, AddressOf Me.CuePropertyChanged
                End If
                _parentOldCue = value
                AddHandler _parentOldCue.PropertyChanged, AddressOf Me.CuePropertyChanged
                Me.NotifyPropertyChanged("ParentCue")
                IsDirty = True
            End If
        End Set
    End Property


    Public Overrides ReadOnly Property LinkType As Models.CueLinks.CueLinkType
        Get
            Return CueLinkType.completion
        End Get
    End Property

    Public Overrides Sub Deactivate()
        ' Clearing _active makes Execute refuse any later call. Removing the singleton handler
        ' matters because a long-lived publisher otherwise keeps this link reachable and keeps
        ' calling it.
        _active = False
        RemoveHandler _parentOldCue.PropertyChanged, AddressOf Me.CuePropertyChanged
        RemoveHandler SharedGlobalCueLink.Instance.PropertyChanged, AddressOf GlobalLinkChanged
        RemoveHandler _childOldCue.PropertyChanged, AddressOf Me.ChildCuePropertyChanged
    End Sub

    ''' <summary>
    ''' If the parentOldCue runs or completes then attempt to execute this cue
    ''' </summary>
    Private Sub CuePropertyChanged(sender As Object, e As PropertyChangedEventArgs)
        If e.PropertyName.Equals("Status") Then
            ' Loaded marks the link as waiting on a running parent; the base child handler leaves
            ' Loaded in place instead of resetting it to Idle.
            If Me._parentOldCue.Status = MovementStateEnum.running And Me.AllLinksEnabled Then
                Me.LinkStatus = CueLinkStatus.Loaded

            End If

            ' Completion is the trigger: Execute loads the child, and the base handler runs it
            ' once the child reports loaded.
            If Me._parentOldCue.Status = MovementStateEnum.complete And Me.AllLinksEnabled Then
                Me.Execute()
            End If
        End If

    End Sub

    ' its a singleton so never disposed
    Private Sub GlobalLinkChanged(sender As Object, e As PropertyChangedEventArgs)
        If e.PropertyName = "AllLinksEnabled" Then
            ' Reads the shared field rather than the sender, so every subscribed link shows Idle
            ' when links are enabled and Inactive when they are disabled.
            If BaseCueLink._allLinksEnabled Then
                Me.LinkStatus = CueLinkStatus.Idle
            End If
            If Not BaseCueLink._allLinksEnabled Then
                Me.LinkStatus = CueLinkStatus.Inactive
            End If
        End If
    End Sub

End Class
End Namespace
