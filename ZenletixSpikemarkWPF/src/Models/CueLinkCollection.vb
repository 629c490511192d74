' Keeps an ObservableCollection of link view models in step with a core CueLinkCollection for
' binding. The constructor builds a view model for each existing core link through the injected
' factory, then follows the core collection's CollectionChanged events: Add builds and registers
' view models, Remove and Reset unregister them. Every register or unregister tells the link's
' child cue its trigger changed and its parent cue its child links changed. Callers change links
' through AddRawLink and DeleteLink, and the view models follow through the event handler.
Imports Zenletix.SpikemarkWPF.ViewModels
Imports Zenletix.SpikemarkWPF.ViewModels.CueLinks
Imports Zenletix.SpikemarkCore.CueLinks
Imports System.Collections.ObjectModel
Imports System.Collections.Specialized
Imports Zenletix.SpikemarkCore
Imports System.Linq

Namespace Models
Public Class CueLinkCollection
    Implements IViewModelBuilder(Of BaseCueLink, BaseCueLinkViewModel)

    Private ReadOnly _rawLinks As Zenletix.SpikemarkCore.CueLinkCollection

    Public Sub New(linkSource As Zenletix.SpikemarkCore.CueLinkCollection, linkFactory As CueLinkFactory)
        _rawLinks = linkSource
        ViewModelBuilder = linkFactory
        CueLinks = New ObservableCollection(Of BaseCueLinkViewModel)
        ' Existing links are registered from a ToList snapshot before the handler is attached, so
        ' links already present are not built a second time by an Add notification.
        For Each link As BaseCueLink In _rawLinks.ToList()
            RegisterLink(link)
        Next
        AddHandler _rawLinks.CollectionChanged, AddressOf HandelRawLinksCollectionChanged
    End Sub

    Public Property ViewModelBuilder As IViewModelFactory(Of BaseCueLink, BaseCueLinkViewModel) Implements IViewModelBuilder(Of BaseCueLink, BaseCueLinkViewModel).ViewModelBuilder

    Public ReadOnly Property CueLinks() As ObservableCollection(Of BaseCueLinkViewModel)

    Public Function GetCuesTrigger(cueVm As CueVM) As BaseCueLinkViewModel
        ' The link whose child is this cue is its trigger. Ids are matched through
        ' Doubles.AreEqual with 0.001, and the result is Nothing when no link targets the cue.
        Return CueLinks.ToList().FirstOrDefault(Function(vm) Doubles.AreEqual(vm.ChildCueViewModel.Id, cueVm.Id, 0.001))
    End Function

    Public Function GetCuesChildLinks(cueVm As CueVM) As List(Of BaseCueLinkViewModel)
        ' Returns a new list on each call, empty when the cue is parent of no link.
        Return CueLinks.ToList().Where(Function(link) Doubles.AreEqual(link.ParentCueViewModel.Id, cueVm.Id, 0.001)).ToList()
    End Function

    ''' <summary>
    ''' A cue that takes part in several links is notified once per link.
    ''' </summary>
    Public Sub LinksUpdated()
        For Each linkVm In CueLinks.ToList()
            linkVm.ChildCueViewModel.CueTriggerUpdated()
            linkVm.ParentCueViewModel.ChildCueLinksUpdated()
        Next
    End Sub

    Public Sub AddRawLink(cueLink As BaseCueLink)
        ' No view model is made here; it appears only when the core collection raises an Add
        ' notification that the handler turns into RegisterLink.
        _rawLinks.Add(cueLink)
    End Sub

    Public Sub DeleteLink(linkVm As BaseCueLinkViewModel)
        ' A link not in the core collection is ignored, and the view model goes away through the
        ' Remove notification.
        If _rawLinks.Contains(linkVm.BackingLink) Then
            _rawLinks.Remove(linkVm.BackingLink)
        End If
    End Sub

    Private Sub RegisterLink(link As BaseCueLink)
        Dim vmParams() As Object = {}
        Dim linkVM As BaseCueLinkViewModel = ViewModelBuilder.Build(link, vmParams)
        ' The factory returns Nothing for link types it does not know, and those links get no view
        ' model.
        If linkVM IsNot Nothing Then
            CueLinks.Add(linkVM)
            linkVM.ChildCueViewModel.CueTriggerUpdated()
            linkVM.ParentCueViewModel.ChildCueLinksUpdated()
        End If
    End Sub

    Private Sub UnregisterLink(link As BaseCueLink)
        ' Matches by reference identity with the backing link, so a different instance with equal
        ' data is not found and nothing happens.
        Dim linkVM As BaseCueLinkViewModel = CueLinks.ToList().FirstOrDefault(Function(lvm) lvm.BackingLink Is link)
        If linkVM IsNot Nothing Then
            CueLinks.Remove(linkVM)
            linkVM.ChildCueViewModel.CueTriggerUpdated()
            linkVM.ParentCueViewModel.ChildCueLinksUpdated()
        End If
    End Sub

    Private Sub HandelRawLinksCollectionChanged(sender As Object, e As NotifyCollectionChangedEventArgs)
        If e.Action = NotifyCollectionChangedAction.Add Then
            For Each obj In e.NewItems
                RegisterLink(DirectCast(obj, BaseCueLink))
            Next
        End If

        If e.Action = NotifyCollectionChangedAction.Remove Then
            For Each obj In e.OldItems
                UnregisterLink(DirectCast(obj, BaseCueLink))
            Next
        End If

        ' Only Add, Remove and Reset are handled. Reset walks a snapshot because UnregisterLink
        ' removes items from CueLinks while looping.
        If e.Action = NotifyCollectionChangedAction.Reset Then
            For Each vm In CueLinks.ToList()
                UnregisterLink(vm.BackingLink)
            Next
        End If
    End Sub
End Class
End Namespace
