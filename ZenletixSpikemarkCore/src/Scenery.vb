Imports Zenletix.SpikemarkCore.SpikemarkActions
Imports Zenletix.SpikemarkCore.Persistence.V2.Models
Imports Zenletix.SpikemarkCore.Persistence.V2
Imports ZENLETIX.Logging


<ExposeToAction()>
Public Class Scenery
    Inherits PersistableComponent

#Region "Types"
    Public Delegate Function StagehandName() As String
#End Region

#Region "Private Storage"
    Private _stagehandName As StagehandName
    Private Const minWagonSize = 0.1
    Private _sceneryMaterial As SceneryMaterialData

    ' Winch defaults
    Private _wagonStyle As WagonType = WagonType.winch
    Private _wagonSizeX As Double = 8
    Private _wagonSizeY As Double = 0.5
    Private _wagonSizeZ As Double = 4
    Private _periaktosSides As Integer = 3

    Private _wagonOriginX As Double
    Private _wagonOriginY As Double
    Private _wagonOriginZ As Double

    Private _wagonOrientationX As Double = 0
    Private _wagonOrientationY As Double = 0
    Private _wagonOrientationZ As Double = 0

    Private _trackOrientationX As Double = 0
    Private _trackOrientationY As Double = 0
    Private _trackOrientationZ As Double = 0

    Private _wagonRotationClockwise As Boolean = True
#End Region

#Region "Constructors, initialisers"
    ''' <summary>
    ''' No dirty handler is attached to the material here, so edits to SceneryMaterial do not
    ''' set IsDirty on this object; MotorName gives an empty string.
    ''' </summary>
    Sub New()
        _stagehandName = Nothing
        _sceneryMaterial = New SceneryMaterialData("", "", "", "", "", "")

    End Sub
    ''' <summary>
    ''' The name is a delegate, so MotorName and ToString show the stagehand's current name each
    ''' time they are read.
    ''' </summary>
    Sub New(ByVal motorName As StagehandName)
        _stagehandName = motorName
        _sceneryMaterial = New SceneryMaterialData("", "", "", "", "", "")
        ' Material edits mark this scenery dirty through OnMaterialDataIsDirtyChanged.
        AddHandler _sceneryMaterial.IsDirtyChanged, AddressOf OnMaterialDataIsDirtyChanged
    End Sub
#End Region

#Region "Properties"

    Public ReadOnly Property SceneryMaterial() As SceneryMaterialData
        Get
            Return _sceneryMaterial
        End Get
    End Property

    'winch properties
    Public Property WagonStyle() As WagonType
        Get
            Return _wagonStyle
        End Get
        Set(ByVal value As WagonType)
            If value <> _wagonStyle Then
                Logging.ActivityLog.LogTrace(Me, $"Changing WagonStyle from {_wagonStyle} to {value}")
                _wagonStyle = value
                NotifyPropertyChanged("WagonStyle")
                IsDirty = True
                ' The style is stored before the sizes change, so the size setters mirror each
                ' other. With X 8 and Z 4, both become 8; setting Z first already updates X,
                ' so the following X assignment changes nothing.
                If value = WagonType.turntable Or value = WagonType.periaktos Then
                    Dim m As Double = Math.Max(WagonSizeX, WagonSizeZ)
                    WagonSizeZ = m
                    WagonSizeX = m
                End If
            End If
        End Set
    End Property

    <ExposeToAction(Name:="WagonSizeX", DisplayName:="Scenery Length", MinDoubleValue:=0, MaxDoubleValue:=200, isDouble:=True)>
    Public Property WagonSizeX() As Double
        Get
            Return _wagonSizeX
        End Get
        Set(ByVal value As Double)
            ' Only values that Doubles.AreEqual does not match within 0.001 count as changes;
            ' matched values are not logged, raise no notification and leave IsDirty
            ' untouched.
            If Not Doubles.AreEqual(value, _wagonSizeX, 0.001) Then
                ActivityLog.LogTrace(Me, $"Changing WagonSizeX from {_wagonSizeX} to {value}")
                ' Sizes below minWagonSize are stored as 0.1, so a value of 0 allowed by the
                ' action range of 0 to 200 is kept as 0.1.
                _wagonSizeX = Math.Max(value, minWagonSize)
                NotifyPropertyChanged("WagonSizeX")
                IsDirty = True
                ' On a turntable or periaktos the footprint stays square. Setting X to 5 sets
                ' Z to 5, and Z's setter sets X to 5 again; that call finds X already equal
                ' and stops.
                If WagonStyle = WagonType.turntable Or WagonStyle = WagonType.periaktos Then
                    WagonSizeZ = _wagonSizeX
                End If
            End If
        End Set
    End Property

    <ExposeToAction(Name:="WagonSizeY", DisplayName:="Scenery Height", MinDoubleValue:=0, MaxDoubleValue:=200, isDouble:=True)>
    Public Property WagonSizeY() As Double
        Get
            Return _wagonSizeY
        End Get
        Set(ByVal value As Double)
            If Not Doubles.AreEqual(value, _wagonSizeY, 0.001) Then
                ActivityLog.LogTrace(Me, $"Changing WagonSizeY from {_wagonSizeY} to {value}")
                _wagonSizeY = Math.Max(value, minWagonSize)
                NotifyPropertyChanged("WagonSizeY")
                IsDirty = True
            End If
        End Set
    End Property

    <ExposeToAction(Name:="WagonSizeZ", DisplayName:="Scenery Width", MinDoubleValue:=0, MaxDoubleValue:=200, isDouble:=True)>
    Public Property WagonSizeZ() As Double
        Get
            Return _wagonSizeZ
        End Get
        Set(ByVal value As Double)
            If Not Doubles.AreEqual(value, _wagonSizeZ, 0.001) Then
                ActivityLog.LogTrace(Me, $"Changing WagonSizeZ from {_wagonSizeZ} to {value}")
                _wagonSizeZ = Math.Max(value, minWagonSize)
                NotifyPropertyChanged("WagonSizeZ")
                IsDirty = True
                ' This mirrors the X setter: both sizes stay equal for turntable and periaktos
                ' styles, and the equality check on the echoed value ends the exchange.
                If WagonStyle = WagonType.turntable Or WagonStyle = WagonType.periaktos Then
                    WagonSizeX = _wagonSizeZ
                End If
            End If
        End Set
    End Property

    Public Property PeriaktosSides() As Integer
        Get
            Return _periaktosSides
        End Get
        Set(ByVal value As Integer)
            If value <> _periaktosSides Then
                ActivityLog.LogTrace(Me, $"Changing PeriaktosSides from {_periaktosSides} to {value}")
                ' Any value below 4 is stored as 3, so 0, 2 or -1 all give three sides. The
                ' check above compares the raw value, so setting 2 while 3 is stored still
                ' notifies and sets IsDirty.
                _periaktosSides = If(value < 4, 3, value)
                NotifyPropertyChanged("PeriaktosSides")
                IsDirty = True
            End If
        End Set
    End Property

    Public Property WagonOriginX() As Double
        Get
            Return _wagonOriginX
        End Get
        Set(ByVal value As Double)
            If Not Doubles.AreEqual(value, _wagonOriginX, 0.001) Then
                ActivityLog.LogTrace(Me, $"Changing WagonOriginX from {_wagonOriginX} to {value}")
                _wagonOriginX = value
                NotifyPropertyChanged("WagonOriginX")
                IsDirty = True
            End If
        End Set
    End Property

    Public Property WagonOriginY() As Double
        Get
            Return _wagonOriginY
        End Get
        Set(ByVal value As Double)
            If Not Doubles.AreEqual(value, _wagonOriginY, 0.001) Then
                ActivityLog.LogTrace(Me, $"Changing WagonOriginY from {_wagonOriginY} to {value}")
                _wagonOriginY = value
                NotifyPropertyChanged("WagonOriginY")
                IsDirty = True
            End If
        End Set
    End Property

    Public Property WagonOriginZ() As Double
        Get
            Return _wagonOriginZ
        End Get
        Set(ByVal value As Double)
            If Not Doubles.AreEqual(value, _wagonOriginZ, 0.001) Then
                ActivityLog.LogTrace(Me, $"Changing WagonOriginZ from {_wagonOriginZ} to {value}")
                _wagonOriginZ = value
                NotifyPropertyChanged("WagonOriginZ")
                IsDirty = True
            End If
        End Set
    End Property

    Public Property WagonOrientationX() As Double
        Get
            Return _wagonOrientationX
        End Get
        Set(ByVal value As Double)
            If Not Doubles.AreEqual(value, _wagonOrientationX, 0.001) Then
                ActivityLog.LogTrace(Me, $"Changing WagonOrientationX from {_wagonOrientationX} to {value}")
                _wagonOrientationX = value
                NotifyPropertyChanged("WagonOrientationX")
                IsDirty = True
            End If
        End Set
    End Property

    Public Property WagonOrientationY() As Double
        Get
            Return _wagonOrientationY
        End Get
        Set(ByVal value As Double)
            If Not Doubles.AreEqual(value, _wagonOrientationY, 0.001) Then
                ActivityLog.LogTrace(Me, $"Changing WagonOrientationY from {_wagonOrientationY} to {value}")
                _wagonOrientationY = value
                NotifyPropertyChanged("WagonOrientationY")
                IsDirty = True
            End If
        End Set
    End Property

    Public Property WagonOrientationZ() As Double
        Get
            Return _wagonOrientationZ
        End Get
        Set(ByVal value As Double)
            If Not Doubles.AreEqual(value, _wagonOrientationZ, 0.001) Then
                _wagonOrientationZ = value
                NotifyPropertyChanged("WagonOrientationZ")
                IsDirty = True
            End If
        End Set
    End Property

    Public Property TrackOrientationX() As Double
        Get
            Return _trackOrientationX
        End Get
        Set(ByVal value As Double)
            If Not Doubles.AreEqual(value, _trackOrientationX, 0.001) Then
                ActivityLog.LogTrace(Me, $"Changing TrackOrientationX from {_trackOrientationX} to {value}")
                _trackOrientationX = value
                NotifyPropertyChanged("TrackOrientationX")
                IsDirty = True
            End If
        End Set
    End Property

    Public Property TrackOrientationY() As Double
        Get
            Return _trackOrientationY
        End Get
        Set(ByVal value As Double)
            If Not Doubles.AreEqual(value, _trackOrientationY, 0.001) Then
                ActivityLog.LogTrace(Me, $"Changing TrackOrientationY from {_trackOrientationY} to {value}")
                _trackOrientationY = value
                NotifyPropertyChanged("TrackOrientationY")
                IsDirty = True
            End If
        End Set
    End Property

    Public Property TrackOrientationZ() As Double
        Get
            Return _trackOrientationZ
        End Get
        Set(ByVal value As Double)
            If Not Doubles.AreEqual(value, _trackOrientationZ, 0.001) Then
                ActivityLog.LogTrace(Me, $"Changing TrackOrientationZ from {_trackOrientationZ} to {value}")
                _trackOrientationZ = value
                NotifyPropertyChanged("TrackOrientationZ")
                IsDirty = True
            End If
        End Set
    End Property

    Public Property WagonRotationClockwise() As Boolean
        Get
            Return _wagonRotationClockwise
        End Get
        Set(ByVal value As Boolean)
            If value <> _wagonRotationClockwise Then
                ActivityLog.LogTrace(Me, $"Changing WagonRotationClockwise from {_wagonRotationClockwise} to {value}")
                _wagonRotationClockwise = value
                NotifyPropertyChanged("WagonRotationClockwise")
                IsDirty = True
            End If
        End Set
    End Property


    Private ReadOnly Property MotorName() As String
        Get
            ' An empty string stands in when no delegate was given.
            Return If(_stagehandName Is Nothing, "", _stagehandName.Invoke())
        End Get
    End Property
#End Region

    ''' <summary>
    ''' Only a change to dirty is passed up; when the material becomes clean again, IsDirty on
    ''' this object is left as it is.
    ''' </summary>
    Private Function OnMaterialDataIsDirtyChanged(ByVal sender As IPersistable)
        If sender.IsDirty Then
            IsDirty = True
        End If
    End Function

    Public Overrides Function ToString() As String
        Return $"Scenery for {MotorName}"
    End Function

End Class

''' <summary>
''' A sequence of linked cues that starts at a base cue. Its Status is worked out from its cues
''' and updated whenever a cue's Status changes.
''' </summary>
Public Class PresetSequence
    Inherits PersistableComponent

#Region "Storage"
    Public Event CuesAddedToSequence()

    Private _baseOldCue As OldCue                               ' The baseOldCue OldCue 
    Private _cues As ObjectModel.ObservableCollection(Of OldCue)                           ' All the OldCues in this sequence
    Private _links As ObjectModel.ObservableCollection(Of Models.CueLinks.BaseCueLink)             ' All the Links in this sequence
    Private _status As MovementStateEnum                            ' Status of the sequence derived from that of the children
    Private _lastCue As OldMovement
    Private _isCircular As Boolean = False

#End Region

#Region "Constructors"
    ' Due to the Asynchronous nature of the app, all system structures are created before assembling - but unable to be fully loaded at the time.
    Public Sub New(ByVal c As OldCue)                            ' Create a new empty sequence with given OldCue as the first - not yet added to the main sequence list
        _baseOldCue = c
        _cues = New ObjectModel.ObservableCollection(Of OldCue)
        _links = New ObjectModel.ObservableCollection(Of Models.CueLinks.BaseCueLink)
        ' The handler is attached before the base cue is added, so the base cue also gets the
        ' status and stagehand handlers.
        AddHandler _cues.CollectionChanged, AddressOf HandleCuesCollectionChanged
        ' add the first cue to the sequence - others loaded by add link
        AddCues(_baseOldCue)
    End Sub
#End Region

#Region "Properties"
    Public ReadOnly Property BaseOldCue As OldCue                               ' The Base OldCue
        Get
            Return _baseOldCue
        End Get
    End Property

    Public ReadOnly Property Cues As ObjectModel.ObservableCollection(Of OldCue)                           ' A list of all the OldCues in this sequence
        Get
            Return _cues
        End Get
    End Property

    Public ReadOnly Property Links As ObjectModel.ObservableCollection(Of Models.CueLinks.BaseCueLink)             ' A List of all the Links in this sequence
        Get
            Return _links
        End Get
    End Property

    Public Property Status As MovementStateEnum
        Get
            Return _status
        End Get
        Protected Set(ByVal value As MovementStateEnum)
            If value <> _status Then
                _status = value
                NotifyPropertyChanged("Status")
            End If
        End Set
    End Property
    Public Property LastCue As OldMovement
        Get
            Return _lastCue
        End Get
        Protected Set(ByVal value As OldMovement)
            If value IsNot _lastCue Then
                _lastCue = value
                NotifyPropertyChanged("LastCue")
            End If
        End Set
    End Property
    Public Property CircularSequence As Boolean
        Get
            Return _isCircular
        End Get
        Protected Set(ByVal value As Boolean)
            If value <> _isCircular Then
                _isCircular = value
                NotifyPropertyChanged("CircularSequence")
            End If
        End Set
    End Property
#End Region

#Region "Public Methods"
    Public Sub AddCues(ByVal c As OldCue)
        IsDirty = True
        AddCue(c)
    End Sub

    ''' <summary>
    ''' Removes the link, then its child cue, then every link leaving that child, working down
    ''' the chain. The base cue never leaves Cues; a link back to it only clears
    ''' CircularSequence.
    ''' </summary>
    Public Sub RemoveCues(ByVal l As Models.CueLinks.BaseCueLink)
        IsDirty = True

        ' remove the given link from the list
        RemoveLinkByChild(l)

        ' remove the child OldCue from the sequence (OLD - avoiding the first cue) (NEW - including the first cue)
        ' create circular sequence flag for the UI
        If l.ChildOldCue.ID.Equals(_baseOldCue.ID) Then
            CircularSequence = False
        Else
            Cues.Remove(l.ChildOldCue)
        End If

        ' get the link with matching parent - if found call this sub recursive for the child OldCue (the branches)
        ' The base OldCue is a special case that does not have a parent, therefore the last link is the top-most OldCue.
        ' This prevents a webForms/wmpf style of link return stack bug.
        LastCue = Cues.Last

        ' This will change top-down user-removal sequence to bottom-up - but is essential given the recursive algorithm
        ' must work from the cue to the base, not the other way!
        Dim parents = GetCueParentLinks(l.ChildOldCue)
        If parents.Any Then
            For Each link In parents
                ' Links that leave the base cue are skipped, so removing a link back to the
                ' base does not take the rest of the sequence with it.
                If Not link.ParentOldCue.ID.Equals(_baseOldCue.ID) Then
                    RemoveCues(link)
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' The checks run in priority order: a loaded base cue wins, then a complete last cue, then
    ''' any faulted cue, then any running cue; otherwise the sequence is unloaded.
    ''' </summary>
    Public Sub UpdateStatus()
        ' Sets the sequence status based on the status of all children

        ' The status applies only to the root sequence cue? Should it preordain the state of all children?
        If BaseOldCue.Status = MovementStateEnum.loaded Then
            Status = MovementStateEnum.loaded
            Exit Sub
        End If
        ' if the last cue in the sequence has status complete, then the sequence is complete
        If LastCue.Status = MovementStateEnum.complete Then
            Status = MovementStateEnum.complete
            Exit Sub
        End If
        ' look for a running cue, then look for a faulted and stop there
        Dim isRunning As Boolean = False
        Dim isFaulted As Boolean = False
        For Each c In Cues
            If c.Status = MovementStateEnum.running Then isRunning = True
            If c.Status = MovementStateEnum.faulted Then isFaulted = True
        Next

        ' set the status for the given state
        If isFaulted Then Status = MovementStateEnum.faulted : Exit Sub
        If isRunning Then Status = MovementStateEnum.running : Exit Sub
        Status = MovementStateEnum.unloaded ' should pick up others than null or undefined
    End Sub

    Public Function GetMotorsLastMove(ByVal motor As Motor, ByVal oldMove As OldMovement) As OldMovement
        Return Nothing

    End Function

    Public Overrides Function ToString() As String
        Return $"Sequence with base cue #{BaseOldCue.ID} with {Links.Count} links and {Cues.Count} cues"
    End Function

    ''' <summary>
    ''' A move equal to oldMove does not count, so a caller can ask whether the stagehand
    ''' appears in any other move. Single moves and moves one group level down are checked.
    ''' </summary>
    Public Function IsMotorInSequence(ByVal stagehand As Stagehand, Optional oldMove As OldMovement = Nothing) As Boolean
        For Each OldCue As OldCue In Cues
            ' get the OldMovement that contains the stagehand and handle it
            ' try a single move first
            Dim move As OldMovement = OldCue.Children.GetMoveByStagehandId(stagehand.ID)
            ' Both sides of And are always evaluated; neither has side effects here.
            If move IsNot Nothing And move IsNot oldMove Then Return True
            ' then look for a group move
            For Each move In OldCue.Children
                Dim mm = TryCast(move, OldGroupMovement)
                Dim m As OldMovement
                If mm IsNot Nothing Then
                    m = (mm.Children.GetMoveByStagehandId(stagehand.ID))
                    If m IsNot Nothing And m IsNot oldMove Then Return True
                End If
            Next
        Next
        Return False
    End Function

    Public Function IsMoveInSequence(ByVal move As OldMovement) As Boolean
        ' Checks if the given move is available in the sequence
        For Each OldCue As OldCue In Cues
            ' get the OldMovement that contains the stagehand and handle it
            ' try a single move first
            If OldCue.Children.Contains(move) Then Return True
            ' then look for a group move
            For Each m In OldCue.Children
                Dim mm = TryCast(m, OldGroupMovement)
                If mm IsNot Nothing Then
                    If mm.Children.Contains(move) Then Return True
                End If
            Next
        Next
        Return False
    End Function
    Public Function IsCueInSequence(ByVal move As OldMovement) As Boolean
        For Each r As OldCue In Cues
            ' Is the move the OldCue
            If r.ID.Equals(move.Parent.ID) Then Return True
            ' Is the move in a parallel move ?
            For Each m In r.Children
                Dim mm = TryCast(m, OldGroupMovement)
                If mm IsNot Nothing Then
                    If move.Parent.ID.Equals(mm.ID) Then       ' if the move is a group move
                        Return True
                    End If
                End If
            Next
        Next
        Return False
    End Function
#End Region

#Region "Helpers"
    ''' <summary>
    ''' Returns links whose parent is the given cue, meaning the links leaving it.
    ''' </summary>
    Private Function GetCueParentLinks(ByVal parent As OldCue) As List(Of Models.CueLinks.BaseCueLink)
        Dim ls As New List(Of Models.CueLinks.BaseCueLink)
        For Each l In Links
            If l.ParentOldCue Is parent Then ls.Add(l)
        Next
        Return ls
    End Function

    ''' <summary>
    ''' Every link whose child has the same ID is removed, not only the given instance. ToList
    ''' copies the list first, so removing items does not break the loop.
    ''' </summary>
    Private Sub RemoveLinkByChild(ByVal l As Models.CueLinks.BaseCueLink)
        For Each link In Links.ToList
            If l.ChildOldCue.ID.Equals(link.ChildOldCue.ID) Then
                Links.Remove(link)
            End If
        Next
    End Sub

    Private Sub AddLinks(ByVal newLinks As List(Of Models.CueLinks.BaseCueLink))
        ' link adding is done from the user, no need to test for group or single movements
        For Each nl In newLinks
            ' The type must match exactly, so only links of type InputCueLink itself are kept
            ' out; duplicates are skipped by Contains.
            If nl.GetType IsNot GetType(Models.CueLinks.InputCueLink) Then
                If Not Links.Contains(nl) Then Links.Add(nl)
            End If
        Next
    End Sub

    ''' <summary>
    ''' A cue already in the list is ignored: LastCue stays as it is, no event is raised, and no
    ''' second set of handlers is attached.
    ''' </summary>
    Private Sub AddCue(ByVal newOldCue As OldCue)
        If Not Cues.Contains(newOldCue) Then
            Cues.Add(newOldCue)
            ' LastCue always follows the most recently added cue.
            LastCue = Cues.Last
            RaiseEvent CuesAddedToSequence()
        End If
    End Sub

    Private Sub HandleAddingLink(ByVal link As Models.CueLinks.BaseCueLink)
        If Cues.Contains(link.ParentOldCue) Then
            AddCues(link.ParentOldCue)
        End If
    End Sub

    Private Sub HandleRemovingLink(ByVal link As Models.CueLinks.BaseCueLink)
        ' Remove the OldCue from the sequence if it is removed from the links
        If Links.Contains(link) Then RemoveCues(link)
    End Sub
#End Region

#Region "Handlers and handler-related"
    ''' <summary>
    ''' Any change to Cues marks the sequence dirty, including the base cue being added in the
    ''' constructor.
    ''' </summary>
    Private Sub HandleCuesCollectionChanged(ByVal sender As Object, ByVal e As Specialized.NotifyCollectionChangedEventArgs)
        IsDirty = True
        ' add a property changed event handler to watch the changing status of sequence cues
        If e.Action = Specialized.NotifyCollectionChangedAction.Add Then
            For Each item As OldCue In e.NewItems
                AddHandler item.PropertyChanged, AddressOf HandleChildCuePoropertyChanged
                AddHandler item.MovementStagehandChanged, AddressOf HandleStagehandPropertyChanged
            Next
        End If
        ' remove the property changed event handler
        If e.Action = Specialized.NotifyCollectionChangedAction.Remove Then
            For Each item As OldCue In e.OldItems
                RemoveHandler item.PropertyChanged, AddressOf HandleChildCuePoropertyChanged
                RemoveHandler item.MovementStagehandChanged, AddressOf HandleStagehandPropertyChanged
            Next
        End If
    End Sub

    Public Event ChildStagehandPropertyChanged()
    Private Sub HandleStagehandPropertyChanged(ByVal stagehand As Stagehand)
        RaiseEvent ChildStagehandPropertyChanged()

    End Sub


    ''' <summary>
    ''' Only Status changes on a cue trigger UpdateStatus; other properties are ignored.
    ''' </summary>
    Private Sub HandleChildCuePoropertyChanged(ByVal sender As Object, ByVal e As System.ComponentModel.PropertyChangedEventArgs)
        '  pass status chanages from child OldCues to the sequece UI
        If e.PropertyName = "Status" Then
            UpdateStatus()
        End If
    End Sub
#End Region
End Class
