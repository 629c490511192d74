#Region "libraries"

Imports System.Collections.ObjectModel
Imports System.Windows
Imports System.Windows.Media
Imports Zenletix.SpikemarkWPF.ViewModels.Movements
Imports Zenletix.SpikemarkWPF.Models
Imports Zenletix.SpikemarkCore
Imports ZENLETIX.DataStructures
#End Region

Namespace ViewModels.Stagehands

    ''' <summary>
    ''' abstract base class for stagehand view models
    ''' </summary>
    ''' <remarks></remarks>
    Public MustInherit Class StagehandVM
        Inherits SecuredBaseViewModel
        Implements IEquatable(Of StagehandVM)
        Implements IAddableToSequenceStep
#Region "properties and constants"

        ''' <summary>
        ''' Colours are ARGB hex strings with alpha FF, so all of them are opaque. Switch Off and
        ''' network Connected share the same value.
        ''' </summary>
        Private Const DEFAULT_STAGEHAND_COLOR As String = "#FF348FEB"
        Private Const SWITCH_ACTIVATED_COLOR As String = "#FFDC143C"
        Private Const SWITCH_CLEAR_COLOR As String = "#FF228B22"
        Private Const SWITCH_UNKNOWN_COLOR As String = "#FFA9A9A9"
        Private Const NETWORK_CONNECTED_COLOR As String = "#FF228B22"
        Private Const NETWORK_CONNECTING_COLOR As String = "#FFFFFF00"
        Private Const NETWORK_DISCONNECTED_COLOR As String = "#FFA9A9A9"
        Private Const INACTIVE_COLOR As String = "#FFD3D3D3"
        Private Const ACTIVE_COLOR As String = "#FFFFFFFF"

        ''' <summary>
        ''' These are resource key names, not colours. A switch that is On is drawn with the error
        ''' brush.
        ''' </summary>
        Private Const SWITCH_ACTIVATED_BRUSHNAME As String = "StatusPolygonErrorBrush"     'On equals this brush
        Private Const SWITCH_CLEAR_BRUSHNAME As String = "StatusPolygonSuccessBrush"
        Private Const SWITCH_UNKNOWN_BRUSHNAME As String = "StatusPolygonIdleBrush"

        Public MustOverride ReadOnly Property StagehandStateBrush As Windows.Media.Brush
        Public MustOverride ReadOnly Property StagehandStateIconStyle As Windows.Style
        Public MustOverride ReadOnly Property StagehandStateDescription As String
        Public MustOverride ReadOnly Property StateBorderColor As SolidColorBrush
        Private _hardwareInfo As StagehandHardware.StagehandHardwareInfo

        ' collection of spikes for this Stagehand
        Private _Spikes As ObservableCollection(Of SpikeVM)
        ''' <summary>
        ''' The base class creates this empty, and its own AddNewSpike adds nothing.
        ''' </summary>
        Public ReadOnly Property Spikes() As ObservableCollection(Of SpikeVM)
            Get
                Return _Spikes
            End Get
        End Property

        ' Firmware outdated notice utility instance
        Private _FirmwareNoticeManager As StagehandFirmwareNoticeManager
        Public Property FirmwareNoticeManager As StagehandFirmwareNoticeManager
            Get
                Return _FirmwareNoticeManager
            End Get
            Set(value As StagehandFirmwareNoticeManager)
                _FirmwareNoticeManager = value
            End Set
        End Property

        ' backing stagehand object
        Private ReadOnly _backingStagehand As Stagehand
        Public ReadOnly Property BackingStagehand() As Stagehand
            Get
                Return _backingStagehand
            End Get
        End Property

        ''' <summary>
        ''' passthru property to backing stagehand
        ''' </summary>
        ''' <remarks></remarks>
        <Zenletix.SpikemarkCore.Auth.Aspects.AuthorizationAspect(PermissionName:="Stagehand Name")>
        Public Property Name() As String
            Get
                Return BackingStagehand.Name
            End Get
            Set(value As String)
                ' Assigning the current name returns before writing, so no notifications are
                ' raised.
                If value = BackingStagehand.Name Then
                    ' dupe
                    Exit Property
                End If

                BackingStagehand.Name = value

                NotifyPropertyChanged("Name")
                ' ShortName is derived from Name and must be raised with it.
                NotifyPropertyChanged("ShortName")
            End Set
        End Property

        ''' <summary>
        ''' passthru property to backing stagehand
        ''' </summary>
        ''' <remarks></remarks>
        Public ReadOnly Property ID() As Guid
            Get
                Return _backingStagehand.ID
            End Get
        End Property

        ''' <summary>
        ''' returns Name truncated
        ''' </summary>
        ''' <remarks></remarks>
        Public ReadOnly Property ShortName() As String
            Get
                ' Names of up to 20 characters pass unchanged. Longer names keep 17 characters
                ' plus "...", which is again 20. For example, a 25-character name becomes its
                ' first 17 characters plus "...".
                If Name.Length <= 20 Then
                    Return Name
                Else
                    Return String.Format("{0}...", Name.Substring(0, 17))
                End If
            End Get
        End Property

        ''' <summary>
        ''' passthru to backing stagehand
        ''' </summary>
        ''' <remarks></remarks>
        Public ReadOnly Property StagehandType() As Stagehand.StagehandTypes
            Get
                Return BackingStagehand.StagehandType
            End Get
        End Property

        ''' <summary>
        ''' The setter raises nothing itself. IsActive is raised when the backing stagehand reports
        ''' Active changing.
        ''' </summary>
        <Zenletix.SpikemarkCore.Auth.Aspects.AuthorizationAspect(PermissionName:="Stagehand Active")>
        Public Property IsActive() As Boolean
            Get
                Return BackingStagehand.Active
            End Get
            Set(value As Boolean)
                BackingStagehand.Active = value
            End Set
        End Property

        ''' <summary>
        ''' translates backing stagehand network status into color for display
        ''' returns color as string
        ''' </summary>
        ''' <remarks></remarks>
        Public ReadOnly Property NetworkStatus() As String
            Get
                ' Any status other than Connected or Connecting is shown with the disconnected
                ' colour.
                If BackingStagehand.Connection.Status = ConnectionState.Connected Then
                    Return NETWORK_CONNECTED_COLOR
                ElseIf BackingStagehand.Connection.Status = ConnectionState.Connecting Then
                    Return NETWORK_CONNECTING_COLOR
                Else
                    Return NETWORK_DISCONNECTED_COLOR
                End If
            End Get
        End Property

        ''' <summary>
        ''' ID of parent's stagehand
        ''' for top-level nodes, ID is empty
        ''' other stagehands set parentID
        ''' </summary>
        ''' <remarks></remarks>
        Protected _parentId As Guid = Guid.Empty
        ''' <summary>
        ''' When ParentVm is set, the parent's backing ID wins. _parentId is read only when ParentVm
        ''' is Nothing, and Guid.Empty means top level.
        ''' </summary>
        Public Overridable Property ParentId As Guid
            Get
                If ParentVm Is Nothing Then
                    Return _parentId
                End If

                Return ParentVm.BackingStagehand.ID
            End Get
            Protected Set(value As Guid)
            End Set
        End Property

        ''' <summary>
        ''' passthru to backing Stagehand
        ''' </summary>
        ''' <remarks></remarks>
        Public Property IsSelected() As Boolean
            Get
                Return BackingStagehand.IsSelected
            End Get
            Set(value As Boolean)
                ' The backing stagehand may also report IsSelected, which raises it again through
                ' its handler.
                BackingStagehand.IsSelected = value

                NotifyPropertyChanged("IsSelected")
            End Set
        End Property

        ''' <summary>
        ''' indicates if Stagehand is to be shown due to filtering
        ''' filtering is done by a class that implements the IStagehandFilter interface from Models namespace
        ''' </summary>
        ''' <remarks></remarks>
        Private _iSIncludedInFilter As Boolean = True
        Public Property IsIncludedInFilter() As Boolean
            Get
                Return _iSIncludedInFilter
            End Get
            Set(value As Boolean)
                ' Returning early on an equal value means OnIsIncludedInFilterChanged only ever
                ' sees real changes, with oldValue always different from newValue.
                If _iSIncludedInFilter = value Then
                    ' dupe
                    Return
                End If

                Dim oldValue As Boolean = _iSIncludedInFilter
                _iSIncludedInFilter = value

                ' Bindings are notified before the override hook runs, so the hook sees the new
                ' value already published.
                NotifyPropertyChanged("IsIncludedInFilter")

                OnIsIncludedInFilterChanged(oldValue, _iSIncludedInFilter)
            End Set
        End Property

        ''' <summary>
        ''' virtual method that child classes can override to be alerted when IsIncludedInFilter property changes
        ''' </summary>
        ''' <param name="oldValue"></param>
        ''' <param name="newValue"></param>
        ''' <remarks></remarks>
        Protected Overridable Sub OnIsIncludedInFilterChanged(ByVal oldValue As Boolean, ByVal newValue As Boolean)
        End Sub

        ''' <summary>
        ''' indicates if Stagehand should be visible in the JogControl
        ''' only top level Stagehands are allowed to be visible in JogMode
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public ReadOnly Property VisibilityInJogMode As Visibility
            Get
                ' child stagehands are driven by their parents
                If HasParent Then
                    Return Visibility.Collapsed
                End If

                Return Visibility.Visible
            End Get
        End Property

        ''' <summary>
        ''' indicates if Stagehand should be visible in Cue Mode
        ''' child nodes are not allowed
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public ReadOnly Property VisibilityInCueMode As Visibility
            Get
                ' child stagehands are driven by their parents
                If HasParent Then
                    Return Visibility.Collapsed
                End If

                Return Visibility.Visible
            End Get
        End Property

        ''' <summary>
        ''' Only checks that a parent view model is set. The parent's ID is not compared, unlike
        ''' IsChild.
        ''' </summary>
        Public ReadOnly Property HasParent As Boolean
            Get
                Return _parentVm IsNot Nothing
            End Get
        End Property

        ''' <summary>
        ''' returns true if this Stagehand has a parent
        ''' </summary>
        ''' <remarks></remarks>
        Public ReadOnly Property IsChild As Boolean
            Get
                If _parentVm Is Nothing Then
                    Return False
                End If

                ' A parent whose backing ID equals this one counts for HasParent but not as a
                ' child. This is how HasParent and IsChild can differ.
                Return _parentVm.BackingStagehand.ID <> BackingStagehand.ID
            End Get
        End Property

        Protected _parentVm As StagehandVM = Nothing
        Public Property ParentVm() As StagehandVM
            Get
                Return _parentVm
            End Get
            Set(value As StagehandVM)
                ' There is no same-value check, so every set raises all of these. ParentId and
                ' both visibilities depend on the parent, so they must be refreshed too.
                _parentVm = value

                NotifyPropertyChanged("ParentVm")
                NotifyPropertyChanged("HasParent")
                NotifyPropertyChanged("IsChild")
                NotifyPropertyChanged("ParentId")
                NotifyPropertyChanged("HasChildren")
                NotifyPropertyChanged("VisibilityInJogMode")
                NotifyPropertyChanged("VisibilityInCueMode")
            End Set
        End Property

        ' returns true if this Stagehand has children
        Public ReadOnly Property HasChildren() As Boolean
            Get
                Return BackingStagehand.HasChildren
            End Get
        End Property

        ' returns true if system needs to show new firmware icon
        Public ReadOnly Property FirmwareOutdated As Boolean
            Get
                ' Reads the stagehand's current HardwareInfo, not the cached _hardwareInfo.
                Return BackingStagehand.HardwareInfo.Outdated
            End Get
        End Property

        ' returns true if show new firmware icon
        Public ReadOnly Property ShowNewFirmware As Windows.Visibility
            Get
                If FirmwareOutdated Then
                    Return Windows.Visibility.Visible
                Else
                    Return Windows.Visibility.Collapsed
                End If
            End Get
        End Property


        ''' <summary>
        ''' returns first tag or nothing
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public ReadOnly Property FirstTag() As Tag(Of StagehandVM)
            Get
                ' Tags calls the delegate on every read, so each check here asks the delegate
                ' again.
                If Tags.Count < 1 Then
                    Return Nothing
                End If
                Return Tags.Item(0)
            End Get
        End Property

        ''' <summary>
        ''' gets the color of the FirstTag.Color
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Overridable ReadOnly Property StagehandColor As String
            Get
                ' Read once into a local so the delegate is called only once for this value.
                Dim first As Tag(Of StagehandVM) = FirstTag
                If first Is Nothing Then
                    Return DEFAULT_STAGEHAND_COLOR
                Else
                    Return first.Color
                End If
            End Get
        End Property

        ''' <summary>
        ''' indicates if stagehand color should be shown:
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public ReadOnly Property ShowStagehandColor As Visibility
            Get
                ' The colour swatch is hidden whenever StagehandColor would fall back to the
                ' default colour.
                If FirstTag Is Nothing Then
                    Return Visibility.Collapsed
                Else
                    Return Visibility.Visible
                End If
            End Get
        End Property

        ''' <summary>
        '''  delegate to allow retrieval of CueVM's tags
        ''' </summary>
        ''' <param name="handVm"></param>
        ''' <param name="includeAllTag"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Delegate Function MyTagsDelegate(handVm As StagehandVM, includeAllTag As Boolean) As UniqueObservableList(Of Tag(Of StagehandVM))

        Private _myTagsDelegate As MyTagsDelegate
        Public Property TagsDelegate As MyTagsDelegate
            Get
                Return _myTagsDelegate
            End Get
            Set(value As MyTagsDelegate)
                ' A different delegate can return different tags, so the colour shown from the
                ' first tag must be re-read.
                _myTagsDelegate = value

                NotifyPropertyChanged("StagehandColor")
            End Set
        End Property
        ''' <summary>
        ''' Returned when no delegate is set, so callers get an empty list instead of Nothing.
        ''' </summary>
        Private ReadOnly _emptyTags As New UniqueObservableList(Of Tag(Of StagehandVM))
        Public ReadOnly Property Tags() As UniqueObservableList(Of Tag(Of StagehandVM))
            Get
                ' ask the cue vm was may have tags
                Return If(_myTagsDelegate Is Nothing, _emptyTags, _myTagsDelegate.Invoke(Me, False))
            End Get
        End Property

        ''' <summary>
        ''' indicates if application is running in VS debug mode
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public ReadOnly Property IsDebugging() As Visibility
            Get
                Return Visibility.Visible
            End Get
        End Property

#End Region

#Region "constructors and initialization"


        ''' <summary>
        ''' constructor
        ''' initialize spikes
        ''' </summary>
        ''' <param name="stagehand"></param>
        ''' <remarks></remarks>
        Public Sub New(stagehand As Stagehand)
            ' With no tag delegate, Tags stays empty and StagehandColor falls back to the default
            ' colour.
            Me.New(stagehand, Nothing)
        End Sub

        ''' <summary>
        ''' optionalJaas constructor
        ''' </summary>
        ''' <param name="stagehand"></param>
        ''' <param name="myTagsDelegate"></param>
        ''' <remarks></remarks>
        Public Sub New(stagehand As Stagehand, myTagsDelegate As MyTagsDelegate)
            ' The stagehand must not be Nothing, because its Connection and HardwareInfo are
            ' dereferenced below.
            _backingStagehand = stagehand
            _myTagsDelegate = myTagsDelegate
            ' Cached so that the handler can later be removed from this same object when the
            ' stagehand reports a new HardwareInfo.
            _hardwareInfo = _backingStagehand.HardwareInfo

            _Spikes = New ObservableCollection(Of SpikeVM)

            AddHandler _backingStagehand.Connection.PropertyChanged, AddressOf HandleConnectionPropertyChanged
            AddHandler _backingStagehand.PropertyChanged, AddressOf HandleBackingStagehandPropertyChanged
            AddHandler _hardwareInfo.PropertyChanged, AddressOf HandleHardwareInfoChanged
        End Sub

#End Region

#Region "public methods"

        ''' <summary>
        ''' adds this stagehand to the passed sequence step
        ''' </summary>
        ''' <param name="sequenceStepVM"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public MustOverride Function AddToSequenceStep(ByVal sequenceStepVM As SequenceStepVM) As IAddableToSequenceStep Implements IAddableToSequenceStep.AddToSequenceStep

        ''' <summary>
        ''' call to set stagehand tags relationship changed
        ''' </summary>
        ''' <remarks></remarks>
        Public Sub TagsChanged()
            ' Tags, StagehandColor and ShowStagehandColor all depend on the delegate's result, so
            ' they must be refreshed together.
            NotifyPropertyChanged("Tags")
            NotifyPropertyChanged("StagehandColor")
            NotifyPropertyChanged("ShowStagehandColor")
        End Sub

        ''' <summary>
        ''' given a list of Spikes, return only the spikes that are common with this stagehand's spikes
        ''' a spike is common if it has the same name and value as one of our owned spikes
        ''' </summary>
        ''' <param name="testSpikes"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function GetCommonSpikes(testSpikes As List(Of SpikeVM)) As List(Of SpikeVM)
            ' The result holds this stagehand's own spikes, in the order of testSpikes. Test
            ' spikes with no match are dropped. Two test spikes can map to the same owned spike,
            ' so duplicates are possible.
            Return (From spike In testSpikes Select com = GetCommonSpike(spike) Where com IsNot Nothing).ToList()
        End Function

        ''' <summary>
        ''' checks to see if this stagehand has the same spike as the passed test spike
        ''' returns spike if found, nothing if not
        ''' </summary>
        ''' <param name="spike"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function GetCommonSpike(spike As SpikeVM) As SpikeVM
            ' must match name
            ' must match value
            ' must be a simple type
            Return Spikes.FirstOrDefault(Function(s) s.Name = spike.Name And Doubles.AreEqual(s.Value, spike.Value, 0.01) And spike.Type = SpikeType.Simple)
        End Function

        ''' <summary>
        ''' adds a new spike with the name passed in
        ''' optional position parameter is used to set the new item's position if provided
        ''' </summary>
        ''' <param name="newName"></param>
        ''' <remarks></remarks>
        Public Overridable Sub AddNewSpike(newName As String, Optional position As Double = Double.NaN)
            ' nop
        End Sub

        ''' <summary>
        ''' translates SwitchState to color string for display
        ''' </summary>
        ''' <param name="switchState"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Protected Overridable Function SwitchStateToColor(switchState As Stagehand.SwitchState) As String
            ' Any switch state other than Activated or Clear maps to the unknown colour.
            If switchState = Stagehand.SwitchState.Activated Then
                Return SWITCH_ACTIVATED_COLOR
            ElseIf switchState = Stagehand.SwitchState.Clear Then
                Return SWITCH_CLEAR_COLOR
            End If

            Return SWITCH_UNKNOWN_COLOR
        End Function

        ''' <summary>
        ''' translates SwitchState to brush name
        ''' </summary>
        ''' <param name="switchState"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Protected Overridable Function SwitchStateToBrushName(switchState As Stagehand.SwitchState) As String
            ' Any switch state other than Activated or Clear maps to the unknown brush name.
            If switchState = Stagehand.SwitchState.Activated Then
                Return SWITCH_ACTIVATED_BRUSHNAME
            ElseIf switchState = Stagehand.SwitchState.Clear Then
                Return SWITCH_CLEAR_BRUSHNAME
            End If

            Return SWITCH_UNKNOWN_BRUSHNAME
        End Function

#End Region

#Region "private methods"

        Private Sub HandleConnectionPropertyChanged(sender As Object, e As System.ComponentModel.PropertyChangedEventArgs)
            If e.PropertyName = "Status" Then
                NotifyPropertyChanged("NetworkStatus")
            End If
        End Sub

        Private Sub HandleBackingStagehandPropertyChanged(sender As Object, e As System.ComponentModel.PropertyChangedEventArgs)
            If e.PropertyName = "IsSelected" Then
                NotifyPropertyChanged("IsSelected")
            End If
            If e.PropertyName = "HasChildren" Then
                NotifyPropertyChanged("HasChildren")
            End If
            If e.PropertyName = "ID" Then
                NotifyPropertyChanged("ID")
            End If
            ' A Name change also changes ShortName, so both are raised.
            If e.PropertyName = "Name" Then
                NotifyPropertyChanged("Name")
            End If
            If e.PropertyName = "Name" Then
                NotifyPropertyChanged("ShortName")
            End If
            If e.PropertyName = "Active" Then
                NotifyPropertyChanged("IsActive")
            End If
            If e.PropertyName = "HardwareInfo" Then
                ' The handler must come off the old info before the swap. Otherwise the replaced
                ' object keeps raising into this view model, and the new object's Outdated changes
                ' are never seen.
                RemoveHandler _hardwareInfo.PropertyChanged, AddressOf HandleHardwareInfoChanged
                _hardwareInfo = BackingStagehand.HardwareInfo
                AddHandler _hardwareInfo.PropertyChanged, AddressOf HandleHardwareInfoChanged

                NotifyPropertyChanged("ShowNewFirmware")
                NotifyPropertyChanged("FirmwareOutdated")
                ' A replacement info that is already outdated shows the notice straight away,
                ' without waiting for an Outdated change.
                ShowFirmwareNotice()
            End If
        End Sub

        Private Sub HandleHardwareInfoChanged(sender As Object, e As System.ComponentModel.PropertyChangedEventArgs)
            If e.PropertyName = "Outdated" Then
                NotifyPropertyChanged("ShowNewFirmware")
            End If
            If e.PropertyName = "Outdated" Then
                NotifyPropertyChanged("FirmwareOutdated")
            End If
            If e.PropertyName = "Outdated" Then
                ShowFirmwareNotice()
            End If
        End Sub

        ''' <summary>
        ''' displays the firmware outdated notice if relevant
        ''' </summary>
        ''' <remarks></remarks>
        Private Sub ShowFirmwareNotice()
            ' show notice
            If BackingStagehand.HardwareInfo.Outdated AndAlso FirmwareNoticeManager IsNot Nothing Then
                ' This runs on every Outdated notification and on every HardwareInfo swap while
                ' outdated, so the notice can be shown more than once.
                FirmwareNoticeManager.ShowNotice()
            End If
        End Sub


        ''' <summary>
        ''' handles changes to Tags collection since the stagehand color must be updated when it changes
        ''' </summary>
        ''' <param name="sender"></param>
        ''' <param name="e"></param>
        ''' <remarks></remarks>
        Private Sub HandleTagsCollectionChanged(sender As Object, e As System.Collections.Specialized.NotifyCollectionChangedEventArgs)
            ' Replace and Reset actions attach or detach no tag handlers, but the colour is still
            ' refreshed below.
            If e.Action = Specialized.NotifyCollectionChangedAction.Add Then
                ' attach to items to allow monitoring of color changes
                For Each tag As Tag(Of StagehandVM) In e.NewItems
                    AddHandler tag.PropertyChanged, AddressOf HandleTagPropertyChanged
                Next
            End If
            If e.Action = Specialized.NotifyCollectionChangedAction.Remove Then
                For Each tag As Tag(Of StagehandVM) In e.OldItems
                    RemoveHandler tag.PropertyChanged, AddressOf HandleTagPropertyChanged
                Next
            End If
            NotifyPropertyChanged("StagehandColor")
        End Sub

        ''' <summary>
        ''' updates the stagehand color binding if the associated tag changes color or name
        ''' </summary>
        ''' <param name="sender"></param>
        ''' <param name="e"></param>
        ''' <remarks></remarks>
        Private Sub HandleTagPropertyChanged(sender As Object, e As System.ComponentModel.PropertyChangedEventArgs)
            ' Only a Color change on the current first tag can change StagehandColor. The tag is
            ' compared by reference, so an equal but different tag object is ignored.
            If (Not e.PropertyName = "Color" OrElse FirstTag Is Nothing OrElse Not CType(sender, Tag(Of StagehandVM)) Is FirstTag) Then
                Exit Sub
            End If
            NotifyPropertyChanged("StagehandColor")
        End Sub


#End Region

#Region "implements IEquatable(Of StagehandVM)"

        ''' <summary>
        ''' Equals method to implement IEquatable
        ''' </summary>
        ''' <param name="other"></param>
        ''' <returns>true if Me equals other</returns>
        ''' <remarks>only the backing stagehand's ID is used for comparison</remarks>
        Overloads Function Equals(ByVal other As StagehandVM) As Boolean Implements IEquatable(Of StagehandVM).Equals

            ' Nothing is never equal. The reference check skips the ID comparison for the same
            ' instance.
            If other Is Nothing Then
                Return False
            End If

            If other Is Me Then
                Return True
            End If

            ' ID only
            ' ignoring properties
            Return _backingStagehand.ID = other.BackingStagehand.ID
        End Function

        ''' <summary>
        ''' base egaulity method override
        ''' </summary>
        ''' <param name="obj"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public NotOverridable Overrides Function Equals(ByVal obj As Object) As Boolean

            ' Anything that is not a StagehandVM, including Nothing, compares unequal.
            Dim svm As StagehandVM = TryCast(obj, StagehandVM)

            ' all equality checks must call the IEquatable(Of StagehandVM) version to ensure Dictionary uses only Id for obj.GetHashcode() in Contains()
            Return If(svm Is Nothing, False, Equals(svm))

        End Function

        ''' <summary>
        ''' Removes this stagehand from the cue and indicates success of the operation.
        ''' Provides flexibility because different views (CueVmViews) may require special handling
        ''' </summary>
        ''' <param name="cue"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function DeleteFromCue(cue As CueVM) As Boolean Implements IAddableToSequenceStep.DeleteFromCue
            ' Always reports failure and removes nothing from the cue.
            Return False
        End Function

        Public Shared Operator =(ByVal left As StagehandVM, ByVal right As StagehandVM) As Boolean
            ' Object.Equals returns True when both sides are Nothing and False when only one is.
            ' Otherwise it calls the overridden Equals, so = compares backing IDs.
            Return Object.Equals(left, right)
        End Operator

        Public Shared Operator <>(ByVal left As StagehandVM, ByVal right As StagehandVM) As Boolean
            Return Not (left = right)
        End Operator

#End Region

#Region "public shared methods"

        Public Shared Function GetStagehands(vms As System.Collections.Generic.IList(Of StagehandVM)) As System.Collections.Generic.IList(Of Stagehand)
            ' The result follows the order of vms. A Nothing entry throws when its
            ' BackingStagehand is read.
            Return (From vm In vms Select vm.BackingStagehand).ToList
        End Function

#End Region

    End Class

End Namespace
