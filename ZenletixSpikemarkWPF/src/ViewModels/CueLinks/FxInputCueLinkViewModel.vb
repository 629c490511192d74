' Keeps a WPF editing view model in step with a cue link that fires on one of four inputs of a
' watched effect stagehand. The constructor fills FxsInParent with the FxVM entries of a shared
' stagehand list and then follows that list's additions and removals. An edit follows a fixed
' order: InitializeTemporaryValue copies the link's effect and input number into the Temporary*
' properties, the UI edits those, and UpdateFromTemporaryValue writes them back to the link.
' Change events from the link and from its watched effect are turned into refreshes of InputName
' and FxName.
Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports Zenletix.SpikemarkCore.CueLinks
Imports Zenletix.SpikemarkCore
Imports Zenletix.SpikemarkWPF.ViewModels.Stagehands
Imports ZENLETIX.DataStructures

Namespace ViewModels.CueLinks
    Public Class FxInputCueLinkViewModel
        Inherits BaseCueLinkViewModel


        ''' <summary>
        ''' Shared stagehand list supplied by the caller; only its FxVM members are mirrored into
        ''' FxsInParent.
        ''' </summary>
        Private _stagehandSource As UniqueObservableList(Of StagehandVM)
        ''' <summary>
        ''' Effects that can be chosen as the watched effect, kept in the same order as they arrived
        ''' from the stagehand source.
        ''' </summary>
        Private _FxsInParent As New ObservableCollection(Of FxVM)
        Private ReadOnly _backingFxInputLink As InputCueLink
        ''' <summary>
        ''' Edit-time copies of the link's settings; they reach the backing link only when
        ''' UpdateFromTemporaryValue runs.
        ''' </summary>
        Private _temporaryFxToWatch As FxVM
        Private _temporaryInput1Checked As Boolean
        Private _temporaryInput2Checked As Boolean
        Private _temporaryInput3Checked As Boolean
        Private _temporaryInput4Checked As Boolean

        ''' <summary>
        ''' The initial fill happens before the collection handler is attached, so every stagehand
        ''' present at construction is added exactly once by the loop.
        ''' </summary>
        Public Sub New(link As InputCueLink, parentVm As CueVM, childVm As CueVM, stagehandSource As UniqueObservableList(Of StagehandVM))
            MyBase.New(link, parentVm, childVm)
            _stagehandSource = stagehandSource
            _backingFxInputLink = link
            For Each vm In _stagehandSource.ToList
                AddFxVm(vm)
            Next

            ' Goes through the weak event manager, so the shared list's event does not hold this
            ' view model alive after its view is gone.
            Specialized.CollectionChangedEventManager.AddHandler(_stagehandSource, AddressOf HandleStagehandSourceCollectionChanged)

            AddHandler _backingFxInputLink.PropertyChanged, AddressOf HandleBackingFxInputLinkPropertyChanged
            ' Attached to the effect watched at construction; UpdateFromTemporaryValue moves this
            ' handler whenever the watched effect is replaced.
            AddHandler _backingFxInputLink.FxToWatch.PropertyChanged, AddressOf HandleBackingFxPropertyChanged

        End Sub

        Public ReadOnly Property FxsInParent As ObservableCollection(Of FxVM)
            Get
                Return _FxsInParent
            End Get
        End Property

        Public ReadOnly Property BackingFxInputLink As InputCueLink
            Get
                Return _backingFxInputLink
            End Get
        End Property

        ''' <summary>
        ''' Maps the link's 1-based input number to the matching input name on the watched effect,
        ''' for example Input = 3 returns Input3Name; any number outside 1 to 4 gives an empty
        ''' string.
        ''' </summary>
        Public ReadOnly Property InputName As String
            Get
                Select Case BackingFxInputLink.Input
                    Case 1
                        Return $"{BackingFxInputLink.FxToWatch.Input1Name}"
                    Case 2
                        Return $"{BackingFxInputLink.FxToWatch.Input2Name}"
                    Case 3
                        Return $"{BackingFxInputLink.FxToWatch.Input3Name}"
                    Case 4
                        Return $"{BackingFxInputLink.FxToWatch.Input4Name}"
                    Case Else
                        Return ""
                End Select
            End Get
        End Property

        Public ReadOnly Property FxName As String
            Get
                Return BackingFxInputLink.FxToWatch.Name
            End Get
        End Property

        ''' <summary>
        ''' The four TemporaryFxInputNName properties are computed from this selection, so a new
        ''' selection also raises their change notifications; assigning the same instance raises
        ''' nothing.
        ''' </summary>
        Public Property TemporaryFxToWatch As FxVM
            Get
                Return _temporaryFxToWatch
            End Get
            Set(ByVal value As FxVM)
                If _temporaryFxToWatch Is value Then Return
                _temporaryFxToWatch = value
                NotifyPropertyChanged("TemporaryFxToWatch")
                NotifyPropertyChanged("TemporaryFxInput1Name")
                NotifyPropertyChanged("TemporaryFxInput2Name")
                NotifyPropertyChanged("TemporaryFxInput3Name")
                NotifyPropertyChanged("TemporaryFxInput4Name")
            End Set
        End Property

        ''' <summary>
        ''' Returns an empty string while no effect is selected, which happens when FxsInParent was
        ''' empty at InitializeTemporaryValue.
        ''' </summary>
        Public ReadOnly Property TemporaryFxInput1Name As String
            Get
                If TemporaryFxToWatch Is Nothing Then
                    Return ""
                Else
                    Return TemporaryFxToWatch.Input1Name
                End If
            End Get
        End Property

        Public ReadOnly Property TemporaryFxInput2Name As String
            Get
                If TemporaryFxToWatch Is Nothing Then
                    Return ""
                Else
                    Return TemporaryFxToWatch.Input2Name
                End If
            End Get
        End Property
        Public ReadOnly Property TemporaryFxInput3Name As String
            Get
                If TemporaryFxToWatch Is Nothing Then
                    Return ""
                Else
                    Return TemporaryFxToWatch.Input3Name
                End If
            End Get
        End Property
        Public ReadOnly Property TemporaryFxInput4Name As String
            Get
                If TemporaryFxToWatch Is Nothing Then
                    Return ""
                Else
                    Return TemporaryFxToWatch.Input4Name
                End If
            End Get
        End Property

        ''' <summary>
        ''' The four input flags act as a radio group: setting one to True sets the other three to
        ''' False, each through its own setter so each raises a notification. Setting a flag to
        ''' False clears nothing else, so all four can be False together.
        ''' </summary>
        Public Property TemporaryInput1Checked As Boolean
            Get
                Return _temporaryInput1Checked
            End Get
            Set(value As Boolean)
                _temporaryInput1Checked = value
                NotifyPropertyChanged("TemporaryInput1Checked")
                If _temporaryInput1Checked Then
                    TemporaryInput2Checked = False
                    TemporaryInput3Checked = False
                    TemporaryInput4Checked = False
                End If
            End Set
        End Property

        Public Property TemporaryInput2Checked As Boolean
            Get
                Return _temporaryInput2Checked
            End Get
            Set(value As Boolean)
                _temporaryInput2Checked = value
                NotifyPropertyChanged("TemporaryInput2Checked")
                If _temporaryInput2Checked Then
                    TemporaryInput1Checked = False
                    TemporaryInput3Checked = False
                    TemporaryInput4Checked = False
                End If

            End Set
        End Property

        Public Property TemporaryInput3Checked As Boolean
            Get
                Return _temporaryInput3Checked
            End Get
            Set(value As Boolean)
                _temporaryInput3Checked = value
                NotifyPropertyChanged("TemporaryInput3Checked")
                If _temporaryInput3Checked Then
                    TemporaryInput1Checked = False
                    TemporaryInput2Checked = False
                    TemporaryInput4Checked = False
                End If
            End Set
        End Property

        Public Property TemporaryInput4Checked As Boolean
            Get
                Return _temporaryInput4Checked
            End Get
            Set(value As Boolean)
                _temporaryInput4Checked = value
                NotifyPropertyChanged("TemporaryInput4Checked")
                If _temporaryInput4Checked Then
                    TemporaryInput1Checked = False
                    TemporaryInput2Checked = False
                    TemporaryInput3Checked = False
                End If
            End Set
        End Property
        ''' <summary>
        ''' Writes the backing fields directly so the setters' clearing logic does not run, then
        ''' raises all four notifications. For example, newInput = 2 gives False, True, False,
        ''' False, and a value outside 1 to 4 leaves all four False.
        ''' </summary>
        Private Sub UpdateInputs(newInput As Integer)
            _temporaryInput1Checked = (newInput = 1)
            _temporaryInput2Checked = (newInput = 2)
            _temporaryInput3Checked = (newInput = 3)
            _temporaryInput4Checked = (newInput = 4)

            NotifyPropertyChanged("TemporaryInput1Checked")
            NotifyPropertyChanged("TemporaryInput2Checked")
            NotifyPropertyChanged("TemporaryInput3Checked")
            NotifyPropertyChanged("TemporaryInput4Checked")
        End Sub

        ''' <summary>
        ''' Looks for the view model wrapping the link's current effect by reference; on a match it
        ''' selects that effect, mirrors the input number and stops.
        ''' </summary>
        Public Overrides Sub InitializeTemporaryValue()
            For Each fxVm In FxsInParent.ToList
                If fxVm.BackingStagehand Is BackingFxInputLink.FxToWatch Then
                    TemporaryFxToWatch = fxVm
                    UpdateInputs(BackingFxInputLink.Input)
                    Return
                End If
            Next

            'Possibly could not find the hand that was being watched, if not then set to first available in the list.
            If (FxsInParent.Count >= 1) Then
                ' Falls back to the first listed effect while keeping the link's input number;
                ' with an empty list the temporary values keep whatever they held before.
                TemporaryFxToWatch = FxsInParent(0)
                UpdateInputs(BackingFxInputLink.Input)
            End If
        End Sub

        ''' <summary>
        ''' Needs TemporaryFxToWatch to hold an effect, as InitializeTemporaryValue sets it when
        ''' FxsInParent is not empty. The handler is moved from the old effect to the new one so
        ''' that name changes are followed only on the effect now watched.
        ''' </summary>
        Public Overrides Sub UpdateFromTemporaryValue()
            RemoveHandler BackingFxInputLink.FxToWatch.PropertyChanged, AddressOf HandleBackingFxPropertyChanged
            BackingFxInputLink.FxToWatch = TemporaryFxToWatch.BackingFx
            AddHandler BackingFxInputLink.FxToWatch.PropertyChanged, AddressOf HandleBackingFxPropertyChanged
            ' When no flag is checked the link keeps its previous input number; if several were
            ' checked, the last matching test would decide.
            If TemporaryInput1Checked Then
                BackingFxInputLink.Input = 1
            End If
            If TemporaryInput2Checked Then
                BackingFxInputLink.Input = 2
            End If
            If TemporaryInput3Checked Then
                BackingFxInputLink.Input = 3
            End If
            If TemporaryInput4Checked Then
                BackingFxInputLink.Input = 4
            End If
            ' Clears the error that RemoveFxVm raises when the watched effect leaves the stagehand
            ' source.
            LinkError = False
        End Sub
        ''' <summary>
        ''' Stagehands of any other type are ignored, so FxsInParent only ever holds effects.
        ''' </summary>
        Private Sub AddFxVm(ByVal handVm As StagehandVM)
            Dim fxvm As FxVM = TryCast(handVm, FxVM)
            If fxvm IsNot Nothing Then
                FxsInParent.Add(fxvm)
            End If
        End Sub
        ''' <summary>
        ''' Marks the link as being in error when the effect removed is the one the link currently
        ''' watches, because that link can no longer be satisfied.
        ''' </summary>
        Private Sub RemoveFxVm(ByVal handVm As StagehandVM)
            Dim fxvm As FxVM = TryCast(handVm, FxVM)
            If fxvm IsNot Nothing Then
                FxsInParent.Remove(fxvm)
                If fxvm.BackingFx Is BackingFxInputLink.FxToWatch Then
                    LinkError = True
                End If
            End If
        End Sub
        ''' <summary>
        ''' A change of watched effect changes both the effect name and the resolved input name, so
        ''' that case raises two notifications.
        ''' </summary>
        Private Sub HandleBackingFxInputLinkPropertyChanged(sender As Object, e As PropertyChangedEventArgs)
            If e.PropertyName = "Input" Then
                NotifyPropertyChanged("InputName")
            End If
            If e.PropertyName = "FxToWatch" Then
                NotifyPropertyChanged("InputName")
            End If
            If e.PropertyName = "FxToWatch" Then
                NotifyPropertyChanged("FxName")
            End If
            ' When the link reports it is breaking, both background offsets are set to the same
            ' end value of 1.
            If e.PropertyName = "LinkStatus" Then
                If BackingFxInputLink.LinkStatus = CueLinkStatus.Breaking Then
                    StartingBackgroundOffset = 1
                    EndingBackgroundOffset = 1
                End If
            End If
        End Sub
        ''' <summary>
        ''' Any input name change on the watched effect refreshes InputName even if another input is
        ''' selected, because InputName resolves the selection each time it is read.
        ''' </summary>
        Private Sub HandleBackingFxPropertyChanged(sender As Object, e As PropertyChangedEventArgs)
            If e.PropertyName = "Name" Then
                NotifyPropertyChanged("FxName")
            End If
            If e.PropertyName = "Input1Name" Then
                NotifyPropertyChanged("InputName")
            End If
            If e.PropertyName = "Input2Name" Then
                NotifyPropertyChanged("InputName")
            End If
            If e.PropertyName = "Input3Name" Then
                NotifyPropertyChanged("InputName")
            End If
            If e.PropertyName = "Input4Name" Then
                NotifyPropertyChanged("InputName")
            End If
        End Sub
        ''' <summary>
        ''' Only Add and Remove actions are handled; other actions such as Replace or Reset leave
        ''' FxsInParent unchanged.
        ''' </summary>
        Private Sub HandleStagehandSourceCollectionChanged(sender As Object, e As Specialized.NotifyCollectionChangedEventArgs)
            If (e.Action() = Specialized.NotifyCollectionChangedAction.Add) Then
                For Each newItem In e.NewItems
                    AddFxVm(newItem)
                Next
            End If

            If (e.Action = Specialized.NotifyCollectionChangedAction.Remove) Then
                For Each tossedItem In e.OldItems
                    RemoveFxVm(tossedItem)
                Next
            End If
        End Sub
        ''' <summary>
        ''' Only one ChangeBackgroundColor call runs here, from the loaded colour to the idle colour
        ''' with 0.5 as its last argument; no progress offsets are computed for this link type.
        ''' </summary>
        Protected Overrides Sub StartAnimatedBackground()
            ChangeBackgroundColor(_loadedBackgroundColor, _idleBackgroundColor, 0.5)
        End Sub
    End Class
End Namespace
