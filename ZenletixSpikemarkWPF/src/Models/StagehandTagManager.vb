' Keeps the tags available for stagehand view models and keeps a built-in "All" tag in step with
' an external stagehand list. The constructor creates the All tag first, tags every stagehand
' already in the source, and then subscribes to the source's CollectionChanged. After that, later
' additions join the All tag and removals are stripped from every tag. Each registered tag gets a
' dirty handler and a property-changed handler, which are detached again when the tag is deleted
' or cleared. Every mutation sets IsDirty, and stagehands affected by membership or tag changes
' are told through TagsChanged.
Imports ZENLETIX.DataStructures
Imports Zenletix.SpikemarkCore
Imports Zenletix.SpikemarkWPF.ViewModels
Imports Zenletix.SpikemarkWPF.ViewModels.Stagehands

Namespace Models
    Public Class StagehandTagManager
        Inherits PersistableViewModel

#Region "Members"
        Private Const ALL_STAGEHANDS_NAME As String = "All"
        ''' <summary>
        ''' With this colour, GetTextColor reads C7, C5, C5 (199, 197, 197), giving a luminance of
        ''' about 197.6, which is above 175, so the All tag shows dark text.
        ''' </summary>
        Private Const ALL_STAGEHANDS_COLOR As String = "#FFC7C5C5"

        Private ReadOnly _stagehandSource As UniqueObservableList(Of StagehandVM)
        Private ReadOnly _tags As New UniqueObservableList(Of Tag(Of StagehandVM))
        ''' <summary>
        ''' Created once in the constructor. DeleteTag, UntagStagehand and Clear all refuse to
        ''' remove it or take stagehands out of it.
        ''' </summary>
        Private ReadOnly _allStagehandsTag As Tag(Of StagehandVM)
#End Region

#Region "Constructor"
        Public Sub New(stagehandSource As UniqueObservableList(Of StagehandVM))

            Me._stagehandSource = stagehandSource

            'create the all stagehands Tag and add, this is always first
            _allStagehandsTag = New Tag(Of StagehandVM)(ALL_STAGEHANDS_NAME, ALL_STAGEHANDS_COLOR)
            ' AddNewTag sets IsDirty, and so does the tagging that follows, so a freshly
            ' constructed manager is already marked dirty.
            AddNewTag(_allStagehandsTag)

            PopulateStagehands()
            ' Existing items were handled just above, so the handler only needs to cover later
            ' changes; AddStagehand also skips stagehands the All tag already holds.
            AddHandler _stagehandSource.CollectionChanged, AddressOf HandleStagehandSourceCollectionChanged

        End Sub

#End Region

#Region " Properties "
        Public ReadOnly Property Tags As UniqueObservableList(Of Tag(Of StagehandVM))
            Get
                Return _tags
            End Get
        End Property

        Public ReadOnly Property AllStagehandsTag As Tag(Of StagehandVM)
            Get
                Return _allStagehandsTag
            End Get
        End Property
#End Region

#Region " Tag Management "
        ''' <summary> Adds a new tag to the list of available tags. </summary>
        ''' <param name="tag"> The new tag. </param>
        ''' <returns> Success marker. </returns>
        Public Function AddNewTag(tag As Tag(Of StagehandVM)) As Boolean
            ' Tag equality compares Id, so a tag already present is refused with False, and its
            ' handlers are never attached twice.
            If _tags.Contains(tag) Then Return False
            AddHandler tag.IsDirtyChanged, AddressOf HandleDirtyTag
            AddHandler tag.PropertyChanged, AddressOf HandleTagPropertyChanged
            _tags.Add(tag)
            IsDirty = True

            Return True
        End Function

        ''' <summary> Deletes a tag. </summary>
        ''' <param name="tag"> The tag to delete. </param>
        Public Sub DeleteTag(tag As Tag(Of StagehandVM))
            ' The All tag can never be deleted; the = operator compares Id.
            If tag = AllStagehandsTag Then Return

            ' The member list is copied first so that each formerly tagged stagehand can be
            ' notified once the tag is no longer in Tags.
            Dim stagehandsToNotify As List(Of StagehandVM) = tag.TaggedItems.ToList()
            ' A tag this manager does not hold returns here, with no handlers detached and no
            ' dirty flag set.
            If Not _tags.Remove(tag) Then Return

            RemoveHandler tag.IsDirtyChanged, AddressOf HandleDirtyTag
            RemoveHandler tag.PropertyChanged, AddressOf HandleTagPropertyChanged

            ' will notify anything using Tags
            For Each stagehand In stagehandsToNotify
                stagehand.TagsChanged()
            Next
            IsDirty = True
        End Sub

        ''' <summary>
        ''' This runs for any property change on a tag, such as Name or Color. The snapshot keeps
        ''' the loop intact if a TagsChanged call alters TaggedItems.
        ''' </summary>
        Private Sub HandleTagPropertyChanged(sender As Object, e As System.ComponentModel.PropertyChangedEventArgs)
            Dim tag As Tag(Of StagehandVM) = TryCast(sender, Tag(Of StagehandVM))
            If tag IsNot Nothing Then
                ' tell all tagged stagehands, that their name changes
                For Each stagehand In tag.TaggedItems.ToList()
                    stagehand.TagsChanged()
                Next
            End If
        End Sub

        ''' <summary>
        ''' A tag the manager does not yet hold is registered on the fly. TagsChanged and IsDirty
        ''' run even if the stagehand was already tagged.
        ''' </summary>
        Public Sub TagStagehand(tag As Tag(Of StagehandVM), stagehand As StagehandVM)
            If Not _tags.Contains(tag) Then
                AddNewTag(tag)
            End If
            tag.TaggedItems.Add(stagehand)
            stagehand.TagsChanged()
            IsDirty = True
        End Sub

        ''' <summary>
        ''' Returns False and changes nothing when the tag is All, is not managed here, or does not
        ''' contain the stagehand.
        ''' </summary>
        Public Function UntagStagehand(tag As Tag(Of StagehandVM), stagehand As StagehandVM) As Boolean
            If tag = AllStagehandsTag Then Return False
            If Not _tags.Contains(tag) Then Return False
            If Not tag.TaggedItems.Remove(stagehand) Then Return False
            stagehand.TagsChanged()
            IsDirty = True

            Return True
        End Function

        Public Sub Clear()
            ' The loop iterates a copy because _tags is modified inside it. The All tag stays
            ' registered, but its members are emptied below.
            For Each tag As Tag(Of StagehandVM) In Tags.ToList()
                If tag Is _allStagehandsTag Then Continue For
                RemoveHandler tag.IsDirtyChanged, AddressOf HandleDirtyTag
                RemoveHandler tag.PropertyChanged, AddressOf HandleTagPropertyChanged
                _tags.Remove(tag)
            Next
            AllStagehandsTag.TaggedItems.Clear()
            IsDirty = True
        End Sub

        Public Function GetStagehandTags(stagehand As StagehandVM, Optional includeAllTag As Boolean = True) As UniqueObservableList(Of Tag(Of StagehandVM))
            Dim stagehandTags As New UniqueObservableList(Of Tag(Of StagehandVM))

            For Each tag As Tag(Of StagehandVM) In Tags
                ' A tag is left out only when includeAllTag is False and the tag is the All tag.
                ' For example, a stagehand tagged with All and "Flys" gets both by default, but
                ' only "Flys" with includeAllTag:=False.
                If tag.TaggedItems.Contains(stagehand) AndAlso Not (Not includeAllTag And tag Is _allStagehandsTag) Then
                    stagehandTags.Add(tag)
                End If
            Next

            Return stagehandTags
        End Function

        ''' <summary>
        ''' Only Add and Remove actions are mirrored; Replace, Move and Reset events are ignored
        ''' here.
        ''' </summary>
        Private Sub HandleStagehandSourceCollectionChanged(sender As Object, e As Specialized.NotifyCollectionChangedEventArgs)
            If e.Action = Specialized.NotifyCollectionChangedAction.Add Then
                For Each stagehand In e.NewItems
                    AddStagehand(stagehand)
                Next
            End If
            If e.Action = Specialized.NotifyCollectionChangedAction.Remove Then
                For Each stagehand In e.OldItems
                    HandleStagehandRemoved(stagehand)
                Next
            End If
        End Sub

        Private Function AddStagehand(stagehand As StagehandVM) As Boolean
            ' Guarding on All-tag membership stops a stagehand seen both in PopulateStagehands and
            ' in an Add event from being tagged twice.
            If _allStagehandsTag.TaggedItems.Contains(stagehand) Then Return False
            TagStagehand(_allStagehandsTag, stagehand)
            Return True
        End Function

        Private Sub HandleStagehandRemoved(stagehand As StagehandVM)
            For Each tag As Tag(Of StagehandVM) In Tags
                ' Removes the stagehand from every tag, including All. This path calls neither
                ' TagsChanged nor IsDirty.
                tag.TaggedItems.Remove(stagehand)
            Next
        End Sub

        Private Sub PopulateStagehands()
            For Each stagehand As StagehandVM In _stagehandSource
                AddStagehand(stagehand)
            Next
        End Sub

        Private Sub HandleDirtyTag(sender As IPersistable)
            ' Only a tag becoming dirty is passed on; a tag turning clean does not clear the
            ' manager's flag.
            If sender.IsDirty Then IsDirty = True
        End Sub
#End Region

    End Class
End Namespace
