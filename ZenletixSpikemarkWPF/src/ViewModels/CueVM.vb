' Wraps one Cue for WPF binding: its number, description, notes and color are exposed as
' properties that write through to the cue, and the cue's own PropertyChanged events are raised
' again under the view model's property names. One PlaybackGoTriggerVM is kept for each playback
' of the playback manager. InitChildren builds that list, and it is then kept in step with both
' the manager's Playbacks collection and the cue's Children collection. Drag and drop onto this
' cue, its new-cue area or the trash can creates, renumbers or deletes cues and triggers, then
' resets the list, new-cue and trash-can visibility flags.
Imports Zenletix.SpikemarkCore
Imports System.ComponentModel
Imports Zenletix.SpikemarkWPF.ViewModels.Triggers
Imports System.Collections.ObjectModel
Imports Zenletix.SpikemarkWPF.ViewModels.Stagehands
Imports System.Windows.Input
Imports Zenletix.SpikemarkWPF.Commands.CueCommands
Imports System.Windows
Imports System.Windows.Media
Imports System.Windows.Documents
Imports System.Xml
Imports System.Collections.Specialized
Imports Zenletix.SpikemarkCore.GoableCollections
Imports Zenletix.SpikemarkCore.Triggers
Imports Zenletix.SpikemarkWPF.ViewModels
Imports Zenletix.SpikemarkWPF.Models

Namespace ViewModels
Public Class CueVM
  Inherits BaseGoableVM

  ''' <summary>
  ''' Data format key under which a dragged CueVM is stored; NewCueOnDrop and DeleteFromCueOnDrop
  ''' read it back with e.Data.GetData.
  ''' </summary>
  Public Const CUE_VM_TYPE As String = "IsACueVM"

#Region "private vars"
  Private _cue As Cue
  Private _playbackManager As IPlaybackManager
  Private _cueSource As CueCollection
  Private _presets As PresetCollection

  Private Const LIGHT_TEXT_COLOR As String = "#FFFFFF"
  Private Const DARK_TEXT_COLOR As String = "#000000"

  ''' <summary>
  ''' Compared against the weighted RGB luminance in GetTextColor; only backgrounds brighter than
  ''' this get dark text.
  ''' </summary>
  Private Const LUMINANCE_THRESHOLD As Integer = 175

  ''' <summary>
  ''' Shared brushes, so every CueVM returns one of these same two instances from TextColor.
  ''' </summary>
  Private Shared ReadOnly LIGHT_TEXT_COLOR_BRUSH As SolidColorBrush = New SolidColorBrush(CType(ColorConverter.ConvertFromString(LIGHT_TEXT_COLOR), Windows.Media.Color))
  Private Shared ReadOnly DARK_TEXT_COLOR_BRUSH As SolidColorBrush = New SolidColorBrush(CType(ColorConverter.ConvertFromString(DARK_TEXT_COLOR), Windows.Media.Color))

#End Region

#Region "Mouse event commands"
  ''' <summary>
  ''' Loads the cue into the player.
  ''' </summary>
  Private _LoadCueCmd As ICommand
  Private _UnloadCueCmd As ICommand
  Private _DeleteCueCmd As ICommand
  Private _RestoreCueCmd As ICommand
#End Region

  ''' <summary>
  ''' Builds a cue numbered 1 with no playback manager, so no trigger VMs are created and no
  ''' Playbacks handler is attached.
  ''' </summary>
  Public Sub New()
    Me.New(New Cue(1), Nothing, Nothing, Nothing)
  End Sub

  Public Sub New(ByVal cue As Cue, ByVal playbackManager As IPlaybackManager, ByVal stagehandSource As IList(Of StagehandVM), ByVal presets As PresetCollection)
    ' cueSource is Nothing here, so CreateNewCue on a VM from this overload always returns
    ' Nothing.
    Me.New(cue, playbackManager, stagehandSource, Nothing, presets)
  End Sub

  ''' <summary>
  ''' The fields and the trigger collection must be assigned before InitChildren, which adds to
  ''' _PlaybackGoTriggerVMs and passes _presets to each new trigger VM. The event handlers are
  ''' attached last.
  ''' </summary>
  Public Sub New(ByVal cue As Cue, ByVal playbackManager As IPlaybackManager, ByVal stagehandSource As IList(Of StagehandVM), ByVal cueSource As CueCollection, ByVal presets As PresetCollection)
    MyBase.New(cue, stagehandSource, playbackManager, False)

    _cue = cue
    ' _cue.Color must be a string that ColorConverter can parse, such as "#FF0000".
    _color = New SolidColorBrush(CType(ColorConverter.ConvertFromString(_cue.Color), System.Windows.Media.Color))
    _PlaybackGoTriggerVMs = New ObservableCollection(Of PlaybackGoTriggerVM)()
    _playbackManager = playbackManager
    _cueSource = cueSource
    _presets = presets
    InitChildren()

    ParseNote()

    _LoadCueCmd = New LoadCueCommand(_playbackManager)
    _UnloadCueCmd = New UnloadCueCommand(_cue)
    _DeleteCueCmd = New DeleteCueCommand(_cue)
    _RestoreCueCmd = New RestoreCueCommand(_cue, stagehandSource, playbackManager)
    PasteCmd = New PasteCueCommand(Me)

    If Not _playbackManager Is Nothing Then
      AddHandler _playbackManager.Playbacks.CollectionChanged, AddressOf HandlePlaybacksCollectionChanged
    End If
    AddHandler _cue.PropertyChanged, AddressOf HandleCuePropertyChanged
    AddHandler _cue.Children.CollectionChanged, AddressOf HandleCuePlaybackTriggersCollectionChanged
  End Sub

#Region "Commands"
  Public ReadOnly Property LoadCueCmd As ICommand
      Get
          Return _LoadCueCmd
      End Get
  End Property

  Public ReadOnly Property UnloadCueCmd As ICommand
      Get
          Return _UnloadCueCmd
      End Get
  End Property

  Public ReadOnly Property DeleteCueCmd As ICommand
      Get
          Return _DeleteCueCmd
      End Get
  End Property

  Public ReadOnly Property RestoreCueCmd As ICommand
    Get
      Return _RestoreCueCmd
    End Get
  End Property

  Public Property NewCueDropCmd As ICommand = New DragDropCommand(AddressOf NewCueOnDrop)

  Public Property DeleteFromCueDropCmd As ICommand = New DragDropCommand(AddressOf DeleteFromCueOnDrop)

  Public Property MouseEnterTrashCanCmd As ICommand = New DragDropCommand(AddressOf MouseEnterTrashCan)

  Public Property MouseLeaveTrashCanCmd As ICommand = New DragDropCommand(AddressOf MouseLeaveTrashCan)

  Public Property EmptySpaceMouseUpCmd As ICommand = New DragDropCommand(AddressOf EmptySpaceMouseUp)


#End Region

  Public ReadOnly Property BackingCue As Cue
    Get
      Return _cue
    End Get
  End Property

  Public Property IsNewing As Boolean = False

  ''' <summary>
  ''' If the cue raises PropertyChanged for Color after the write below, HandleCuePropertyChanged
  ''' re-enters this setter with a freshly parsed brush. The string comparison then finds the cue
  ''' already matching and stops a second write, which ends the round trip.
  ''' </summary>
  Public Property Color As SolidColorBrush
    Get
      Return _color
    End Get
    Set(value As SolidColorBrush)
      ' A brush's ToString gives its color as "#AARRGGBB", which is the form stored on the cue.
      If Not value.ToString.Equals(_cue.Color) Then
        _cue.Color = value.ToString
      End If
      If Not value.Equals(_color) Then
        _color = value
        NotifyPropertyChanged("Color")
        NotifyPropertyChanged("TextColor")
      End If
    End Set
  End Property

  ''' <summary>
  ''' The setter raises nothing itself; CueNumber, CueNumberLabel and IsLastCue notifications come
  ''' from HandleCuePropertyChanged when the cue reports the change.
  ''' </summary>
  Public Property CueNumber As Double
    Get
      Return _cue.CueNumber
    End Get
    Set(value As Double)
      If Not value.Equals(_cue.CueNumber) Then
        _cue.CueNumber = value
      End If
    End Set
  End Property

  Public ReadOnly Property CueNumberLabel As String
    Get
      ' Keeps up to five decimals and drops trailing zeros: 3 gives "Cue 3", 2.5 gives "Cue 2.5",
      ' and 1.123456 gives "Cue 1.12346".
      Return String.Format("Cue {0}", _cue.CueNumber.ToString("0.#####"))
    End Get
  End Property

  Public Property Description As String
    Get
      Return _cue.Description
    End Get
    Set(value As String)
      ' A Nothing value raises NullReferenceException on this Equals call; the Notes setter
      ' behaves the same way.
      If Not value.Equals(_cue.Description) Then
        _cue.Description = value
      End If
    End Set
  End Property

  Public Property Notes As String
    Get
      Return _cue.Notes
    End Get
    Set(value As String)
      If Not value.Equals(_cue.Notes) Then
        _cue.Notes = value
        ' ParsedNote is rebuilt only here and in the constructor. HandleCuePropertyChanged raises
        ' Notes and NoteVisibility but does not re-parse.
        ParseNote()
      End If
    End Set
  End Property

  Public ReadOnly Property NoteVisibility As Visibility
    Get
      If String.IsNullOrEmpty(Notes) Then
        Return Visibility.Collapsed
      Else
        Return Visibility.Visible
      End If
    End Get
  End Property

  Private _parsedNote As ObservableCollection(Of Inline)
  Public ReadOnly Property ParsedNote As ObservableCollection(Of Inline)
    Get
      Return _parsedNote
    End Get
  End Property

  ''' <summary>
  ''' Turns the notes into WPF inlines: text inside a bold element becomes Bold runs and all other
  ''' text becomes plain runs. For example, "a &lt;bold&gt;b&lt;/bold&gt; c" yields Run "a ",
  ''' Bold(Run "b") and Run " c". Nothing in Notes formats to "&lt;root&gt;&lt;/root&gt;", which
  ''' gives an empty collection.
  ''' </summary>
  Private Sub ParseNote()
    Dim result As New ObservableCollection(Of Inline)
    Dim isBold As Boolean = False
    ' Wrapping in a root element lets plain text and several elements parse as one XML document.
    ' Notes that are not well-formed XML are shown as plain text.
    Try
    Using reader As XmlReader = XmlReader.Create(New System.IO.StringReader(String.Format("<root>{0}</root>", Notes)))
      Do While reader.Read
        If reader.NodeType = XmlNodeType.Text Then
          If isBold Then
            result.Add(New Bold(New Run(reader.Value)))
          Else
            result.Add(New Run(reader.Value))
          End If
        ElseIf (reader.NodeType = XmlNodeType.Element And reader.Name = "bold") Then
          ' A self-closing bold element has no end tag, so it must not switch bold on. Nested bold
          ' elements are not counted, so the first closing bold tag ends bold text.
          isBold = Not reader.IsEmptyElement
        ElseIf (reader.NodeType = XmlNodeType.EndElement And reader.Name = "bold") Then
          isBold = False
        End If
      Loop
    End Using
    Catch ex As XmlException
      ' Starts over so that runs read before the parse error are dropped; the whole note is then
      ' shown as one plain run.
      result = New ObservableCollection(Of Inline)
      result.Add(New Run(Notes))
    End Try
    _parsedNote = result
    NotifyPropertyChanged("ParsedNote")
  End Sub

  ''' <summary>
  ''' Hidden rather than Collapsed keeps the help message's layout space when the cue has triggers.
  ''' </summary>
  Public ReadOnly Property HelpMessageVisibility As Visibility
    Get
      If _cue.Children.Count = 0 Then
        Return Visibility.Visible
      Else
        Return Visibility.Hidden
      End If
    End Get
  End Property

  Public Overrides Property PasteCmd As ICommand

  Private _PlaybackGoTriggerVMs As ObservableCollection(Of PlaybackGoTriggerVM)
  Public ReadOnly Property PlaybackGoTriggerVMs As ObservableCollection(Of PlaybackGoTriggerVM)
    Get
      Return _PlaybackGoTriggerVMs
    End Get
  End Property

  ''' <summary>
  ''' The field starts at Visibility.Visible, the enum's zero value, until
  ''' ResetPlaybacksListVisibility sets it.
  ''' </summary>
  Private _showPlaybacksList As Visibility

  Public Property PlaybacksListVisibility() As Visibility
    Get
      Return _showPlaybacksList
    End Get
    Set(value As Visibility)
      If value <> _showPlaybacksList Then
        _showPlaybacksList = value
        NotifyPropertyChanged("PlaybacksListVisibility")
      End If
    End Set
  End Property

  Private _color As SolidColorBrush
  Public ReadOnly Property TextColor() As SolidColorBrush
    Get
      ' Recomputed from the current background on every read; the Color setter raises TextColor so
      ' bindings pick up the change.
      Return GetTextColor(Color)
    End Get
  End Property

  Public ReadOnly Property IsLastCue As Boolean
    Get
      ' The last cue is the one whose NextCue refers to itself, the same case GetNewCueNumber
      ' detects by equal numbers.
      Return _cue Is _cue.NextCue
    End Get
  End Property

  Private _newCueVisibility As Visibility = Windows.Visibility.Collapsed
  Public Property NewCueVisibility As Visibility
    Get
      Return _newCueVisibility
    End Get
    Set(value As Visibility)
      If Not value = _newCueVisibility Then
        _newCueVisibility = value
        NotifyPropertyChanged("NewCueVisibility")
      End If
    End Set
  End Property

  ''' <summary>
  ''' Must be set from outside for CreateNewCue to find the view model of the cue it inserts.
  ''' </summary>
  Public Property CueVmSource As FilterableCues

  Public Overrides Property DragDropDataType As String = CUE_VM_TYPE

  Private _expandTrashCan As Boolean = False
  Public Property ExpandTrashCan As Boolean
    Get
      Return _expandTrashCan
    End Get
    Set(value As Boolean)
      If Not value = _expandTrashCan Then
        _expandTrashCan = value
        NotifyPropertyChanged("ExpandTrashCan")
      End If
    End Set
  End Property

  ''' <summary>
  ''' Requires a playback manager, which the parameterless constructor does not supply.
  ''' </summary>
  Public Sub LoadCue()
    _playbackManager.LoadCue(_cue)
  End Sub

  Public Sub UnloadCue()
    _cue.Unload()
  End Sub

  ''' <summary>
  ''' With no triggers on the cue, the list is collapsed and the early return leaves each trigger
  ''' VM's visibility as it was. Otherwise only trigger VMs with a SequenceVM are shown.
  ''' </summary>
  Public Sub ResetPlaybacksListVisibility()
    If BackingCue.Children.Count = 0 Then
      PlaybacksListVisibility = Visibility.Collapsed
      NotifyPropertyChanged("HelpMessageVisibility")
      Return
    End If
    PlaybacksListVisibility = Visibility.Visible
    For Each pbtVM In PlaybackGoTriggerVMs
      If pbtVM.SequenceVM Is Nothing Then
        pbtVM.Visibility = Visibility.Collapsed
      Else
        pbtVM.Visibility = Visibility.Visible
      End If
    Next
    NotifyPropertyChanged("HelpMessageVisibility")
  End Sub
  ''' <summary>
  ''' Used while a drag is over the cue, so that every playback is shown as a drop target.
  ''' </summary>
  Public Sub SetAllPlaybacksToVisible()
    For Each pbtVM In PlaybackGoTriggerVMs
      pbtVM.Visibility = Visibility.Visible
    Next
    PlaybacksListVisibility = Visibility.Visible
  End Sub

  Public Overrides Function GetEditorVM() As BaseGoableEditorVM
    Return New CueEditorVM(Me)
  End Function

  Public Overrides Sub OnDrop(e As DragEventArgs)
    MyBase.OnDrop(e)
    ResetPlaybacksListVisibility()
    ' OnDragEnter shows the new-cue area; OnDrop and OnDragLeave both put it and the playback list
    ' back to the resting state.
    NewCueVisibility = Windows.Visibility.Collapsed
  End Sub

  Public Overrides Sub OnDragEnter(e As DragEventArgs)
    MyBase.OnDragEnter(e)
    SetAllPlaybacksToVisible()
    NewCueVisibility = Windows.Visibility.Visible
  End Sub

  Public Overrides Sub OnDragLeave(e As DragEventArgs)
    MyBase.OnDragLeave(e)
    ResetPlaybacksListVisibility()
    NewCueVisibility = Windows.Visibility.Collapsed
  End Sub

  ''' <summary>
  ''' Checks three drag formats in turn, each independently: an item or sequence, a playback
  ''' trigger, and a whole cue. The first two create a new cue after this one; a dropped cue is
  ''' instead renumbered to fall after this one.
  ''' </summary>
  Private Sub NewCueOnDrop(e As DragEventArgs)
    Dim addableItemOrSequence = e.Data.GetData(ADDABLE_TO_SEQUENCE_STEP_TYPE)
    If Not addableItemOrSequence Is Nothing Then
      e.Handled = True
      Dim newCueVM = CreateNewCue()
      If newCueVM Is Nothing Then Return
      'Get the trigger that has the newly created cue
      Dim newPBTvm = newCueVM.PlaybackGoTriggerVMs.FirstOrDefault
      If newPBTvm Is Nothing Then Return
      ' The item goes to the new cue's first trigger VM, which belongs to the first playback in
      ' the manager's Playbacks order.
      newPBTvm.AddToFirstSequenceStep(addableItemOrSequence)
    End If

    Dim pbtVM As PlaybackGoTriggerVM = e.Data.GetData("PlaybackGoTrigger")
    If Not pbtVM Is Nothing Then
      e.Handled = True
      Dim newCueVM = CreateNewCue()
      If newCueVM Is Nothing Then Return
      ' Matches on playback Number so that the sequence moves to the same playback within the new
      ' cue.
      Dim newPBTvm = newCueVM.PlaybackGoTriggerVMs.FirstOrDefault(Function(pbt) pbt.BackingPlayback.Number = pbtVM.BackingPlayback.Number)
      If newPBTvm Is Nothing Then Return
      newPBTvm.MoveSequenceToMe(pbtVM)
    End If

    Dim droppedCueVM As CueVM = e.Data.GetData(CUE_VM_TYPE)
    If Not droppedCueVM Is Nothing Then
      e.Handled = True
      ' For example, with this cue at 3 and the next at 4, the dropped cue becomes 3.5.
      Dim newCueNumber = GetNewCueNumber()
      droppedCueVM.BackingCue.CueNumber = newCueNumber
    End If

    ResetPlaybacksListVisibility()
    NewCueVisibility = Visibility.Collapsed
    ExpandTrashCan = False
  End Sub

  ''' <summary>
  ''' Handles drops on the trash can. A trigger or cue is deleted only when its delete command
  ''' reports CanExecute.
  ''' </summary>
  Private Sub DeleteFromCueOnDrop(e As DragEventArgs)
    Dim addableItemOrSequence = e.Data.GetData(ADDABLE_TO_SEQUENCE_STEP_TYPE)
    If Not addableItemOrSequence Is Nothing Then
      e.Handled = True
      addableItemOrSequence.DeleteFromCue(Me)
    End If

    Dim pbtVM As PlaybackGoTriggerVM = e.Data.GetData("PlaybackGoTrigger")
    If Not pbtVM Is Nothing Then
      e.Handled = True
      Dim cmd = New DeletePlaybackGoTriggerCommand(pbtVM.BackingPlaybackGoTrigger)
      If cmd.CanExecute(Nothing) Then
        cmd.Execute(Nothing)
      End If
    End If

    Dim droppedCueVM As CueVM = e.Data.GetData(CUE_VM_TYPE)
    If Not droppedCueVM Is Nothing Then
      e.Handled = True
      Dim cmd = New DeleteCueCommand(droppedCueVM.BackingCue)
      If cmd.CanExecute(Nothing) Then
        cmd.Execute(Nothing)
      End If
    End If

    ResetPlaybacksListVisibility()
    NewCueVisibility = Windows.Visibility.Collapsed
    ExpandTrashCan = False
  End Sub

  Private Sub MouseEnterTrashCan(e As DragEventArgs)
    ExpandTrashCan = True
  End Sub

  Private Sub MouseLeaveTrashCan(e As DragEventArgs)
    ExpandTrashCan = False
  End Sub

  Private Sub EmptySpaceMouseUp(e As DragEventArgs)
    ResetPlaybacksListVisibility()
    NewCueVisibility = Windows.Visibility.Collapsed
    ExpandTrashCan = False
  End Sub

  ''' <summary>
  ''' New cue number is the average of the numbers of the cue before and after, or one larger
  ''' than the number of this cue if this is the last cue.
  ''' </summary>
  Private Function GetNewCueNumber() As Double
    ' For example, cues 2 and 3 give 2.5. For the last cue, whose NextCue is itself, 5 gives 6.
    ' Numbers within 0.001 of each other count as equal and also take current + 1.
    Dim currentCueNumber = _cue.CueNumber
    Dim nextCueNumber = _cue.NextCue.CueNumber
    Dim newNumber As Double
    If Doubles.AreEqual(currentCueNumber, nextCueNumber, 0.001) Then
      newNumber = currentCueNumber + 1.0
    Else
      newNumber = (currentCueNumber + nextCueNumber) / 2
    End If
    Return newNumber
  End Function

  ''' <summary>
  ''' The new cue is inserted in number order, and its view model is then looked up by reference in
  ''' CueVmSource.Unfiltered. Nothing is returned if that list does not hold it right after the
  ''' insert, and callers then stop.
  ''' </summary>
  Private Function CreateNewCue() As CueVM
    If _cueSource Is Nothing OrElse CueVmSource Is Nothing Then Return Nothing
    Dim newCueNumber = GetNewCueNumber()
    Dim newCue As New Cue(newCueNumber)
    _cueSource.InsertOrdered(newCue)
    Return CueVmSource.Unfiltered.FirstOrDefault(Function(c) c.BackingCue Is newCue)
  End Function

  Private Function GetTextColor(ByVal bgColor As SolidColorBrush) As SolidColorBrush
    Dim r, g, b As Int32
    r = bgColor.Color.R
    g = bgColor.Color.G
    b = bgColor.Color.B

    ' Uses the 0.299/0.587/0.114 luma weights and ignores alpha. Yellow (255,255,0) scores about
    ' 226 and gets dark text; blue (0,0,255) scores about 29 and gets light text.
    If (r * 0.299 + g * 0.587 + b * 0.114) > LUMINANCE_THRESHOLD Then
      Return DARK_TEXT_COLOR_BRUSH
    Else
      Return LIGHT_TEXT_COLOR_BRUSH
    End If
  End Function

  Private Sub HandleCuePropertyChanged(ByVal sender As Object, ByVal e As PropertyChangedEventArgs)
    If e.PropertyName = "CueNumber" Then
      NotifyPropertyChanged("CueNumber")
      NotifyPropertyChanged("CueNumberLabel")
      NotifyPropertyChanged("IsLastCue")
    End If
    If e.PropertyName = "Description" Then
      NotifyPropertyChanged("Description")
    End If

    If e.PropertyName = "Notes" Then
      NotifyPropertyChanged("Notes")
    End If

    If e.PropertyName = "Notes" Then
      NotifyPropertyChanged("NoteVisibility")
    End If

    If e.PropertyName = "Color" Then
      ' Goes through the Color setter so that Color and TextColor notifications are raised.
      Color = New SolidColorBrush(CType(ColorConverter.ConvertFromString(_cue.Color), System.Windows.Media.Color))
    End If

    If e.PropertyName = "NextCue" Then
      NotifyPropertyChanged("IsLastCue")
    End If
  End Sub

  ''' <summary>
  ''' Only Add and Remove are handled: an added playback gets a trigger VM with no backing trigger
  ''' yet, and a removed playback's VM is dropped and disposed. Other actions, such as Reset, leave
  ''' the list unchanged.
  ''' </summary>
  Private Sub HandlePlaybacksCollectionChanged(sender As Object, e As NotifyCollectionChangedEventArgs)
    If e.Action = NotifyCollectionChangedAction.Add Then
      For Each addedPlayback As Playback In e.NewItems
        PlaybackGoTriggerVMs.Add(New PlaybackGoTriggerVM(BackingCue, addedPlayback, _presets, StagehandVMSource, PlaybackManager))
      Next
    End If
    If e.Action = NotifyCollectionChangedAction.Remove Then
      For Each removedPlayback As Playback In e.OldItems
        Dim pbtVM = PlaybackGoTriggerVMs.FirstOrDefault(Function(vm) vm.BackingPlayback Is removedPlayback)
        If Not pbtVM Is Nothing Then
          PlaybackGoTriggerVMs.Remove(pbtVM)
          pbtVM.Dispose()
        End If
      Next
      ResetPlaybacksListVisibility()
    End If
  End Sub

  ''' <summary>
  ''' The number of trigger VMs stays tied to the playbacks. Adding or removing a cue child only
  ''' attaches or detaches the backing trigger on the VM for the same playback.
  ''' </summary>
  Private Sub HandleCuePlaybackTriggersCollectionChanged(sender As Object, e As NotifyCollectionChangedEventArgs)
    If e.Action = NotifyCollectionChangedAction.Add Then
      For Each pbt As PlaybackGoTrigger In e.NewItems
        Dim pbtVM = PlaybackGoTriggerVMs.FirstOrDefault(Function(vm) vm.BackingPlayback Is pbt.Playback)
        If Not pbtVM Is Nothing Then
          pbtVM.BackingPlaybackGoTrigger = pbt
        End If
      Next
    End If
    If e.Action = NotifyCollectionChangedAction.Remove Then
      For Each pbt As PlaybackGoTrigger In e.OldItems
        Dim pbtVM = PlaybackGoTriggerVMs.FirstOrDefault(Function(vm) vm.BackingPlayback Is pbt.Playback)
        If Not pbtVM Is Nothing Then
          pbtVM.BackingPlaybackGoTrigger = Nothing
        End If
      Next
    End If
    ResetPlaybacksListVisibility()
  End Sub

  ''' <summary>
  ''' Creates one trigger VM per manager playback, in the manager's order. The cue's existing
  ''' trigger for that playback is wrapped when present; otherwise the VM is bound to the cue and
  ''' playback alone. The cast assumes every child of the cue is a PlaybackGoTrigger.
  ''' </summary>
  Private Sub InitChildren()
    If Not _playbackManager Is Nothing Then
      For Each pbt In _playbackManager.Playbacks
        Dim cueChildPlayback = _cue.Children.FirstOrDefault(Function(pb) CType(pb, PlaybackGoTrigger).Playback Is pbt)
        If Not cueChildPlayback Is Nothing Then
          PlaybackGoTriggerVMs.Add(New PlaybackGoTriggerVM(CType(cueChildPlayback, PlaybackGoTrigger), StagehandVMSource, PlaybackManager, _presets, True))
        Else
          PlaybackGoTriggerVMs.Add(New PlaybackGoTriggerVM(BackingCue, pbt, _presets, StagehandVMSource, PlaybackManager))
        End If

      Next
      ResetPlaybacksListVisibility()
    End If
  End Sub

  Public Overrides Function ToString() As String
    Return String.Format("Cue {0} viewmodel", CueNumber)
  End Function


End Class
End Namespace
