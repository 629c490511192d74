' Turns a core cue link into the view model for its runtime type, resolving its parent and child
' cues against a shared list of cue view models. Build looks up both cues by ID and then picks the
' view model class from a TypeOf chain; only input links also receive the stagehand list. Unknown
' link types give Nothing, which callers must check for.
Imports ZENLETIX.DataStructures
Imports Zenletix.SpikemarkCore
Imports Zenletix.SpikemarkWPF.Models
Imports Zenletix.SpikemarkCore.CueLinks
Imports Zenletix.SpikemarkWPF.ViewModels
Imports Zenletix.SpikemarkWPF.ViewModels.CueLinks
Imports Zenletix.SpikemarkWPF.ViewModels.Stagehands

Namespace Models
''' <summary>
''' Creates CueLinkViewModels for the given source data, based on the
''' derived type of the <seealso cref="BaseCueLink" /> object.
''' </summary>
Public Class CueLinkFactory
    Implements IViewModelFactory(Of BaseCueLink, BaseCueLinkViewModel)

    ''' <summary>
    ''' The list is held by reference, and each Build copies it with ToList, so lookups see whatever
    ''' cues it holds at that moment.
    ''' </summary>
    Private _cueVmSource As IList(Of CueVM)
    Private _stagehandSource As UniqueObservableList(Of StagehandVM)

    Public Sub New(cueVmSource As IList(Of CueVM), stagehandSource As UniqueObservableList(Of StagehandVM))
        _cueVmSource = cueVmSource
        _stagehandSource = stagehandSource
    End Sub

    Public Function Build(obj As BaseCueLink, ParamArray params() As Object) As BaseCueLinkViewModel Implements IViewModelFactory(Of BaseCueLink, BaseCueLinkViewModel).Build
        ' Cue IDs are compared through Doubles.AreEqual with 0.001. Either cue view model is
        ' Nothing when no entry matches, and it is passed on as Nothing to the view model
        ' constructor.
        Dim parentCueVm As CueVM = _cueVmSource.ToList().FirstOrDefault(Function(vm) Doubles.AreEqual(vm.BackingCue.ID, obj.ParentCue.ID, 0.001))
        Dim childCueVm As CueVM = _cueVmSource.ToList().FirstOrDefault(Function(vm) Doubles.AreEqual(vm.BackingCue.ID, obj.ChildCue.ID, 0.001))

        Dim viewModel As BaseCueLinkViewModel
        ' Branches are tried in order, so a type deriving from an earlier one would get the
        ' earlier view model class.
        If TypeOf obj Is CompletionCueLink Then
            viewModel = New CompletionCueLinkViewModel(DirectCast(obj, CompletionCueLink), parentCueVm, childCueVm)
        ElseIf TypeOf obj Is TimeCueLink Then
            viewModel = New TimeCueLinkViewModel(DirectCast(obj, TimeCueLink), parentCueVm, childCueVm)
        ElseIf TypeOf obj Is MotorPositionCueLink Then
            viewModel = New MotorPositionCueLinkViewModel(DirectCast(obj, MotorPositionCueLink), parentCueVm, childCueVm)
        ElseIf TypeOf obj Is InputCueLink Then
            viewModel = New FxInputCueLinkViewModel(DirectCast(obj, InputCueLink), parentCueVm, childCueVm, _stagehandSource)
        Else
            ' CueLinkCollection.RegisterLink skips a Nothing result, so unknown link types simply
            ' have no view model.
            viewModel = Nothing
        End If

        Return viewModel
    End Function

    Public Sub UpdateAll(obj As IList(Of BaseCueLinkViewModel)) Implements IViewModelFactory(Of BaseCueLink, BaseCueLinkViewModel).UpdateAll
    End Sub
End Class
End Namespace
