Imports Zenletix.SpikemarkCore.GoableCollections
Imports Zenletix.SpikemarkCore.Spikes
Imports Zenletix.SpikemarkCore.Playbacks
Imports Zenletix.SpikemarkCore.SeqAuthoring
Imports Zenletix.SpikemarkCore.Triggers
Imports System.ComponentModel
Imports System.Reflection

Namespace Movements

  ''' <summary>
  ''' Base for a cue step that drives one stagehand. Two movements for the same stagehand are not
  ''' unique within a collection.
  ''' </summary>
  Public MustInherit Class Movement
    Inherits BaseGoable
    Implements IMotionParameters

    Private ReadOnly _stagehand As Stagehand

    Public MustOverride Property Position As Spike

    Public Sub New(stagehand As Stagehand, guid As Guid)
      MyBase.New(New GoableCollection, guid)
      _stagehand = stagehand
    End Sub

    Public Overridable Function GetPreviousMovement() As Movement
      Dim movementType As Type = Me.GetType()
      ' Calls the protected generic overload with the runtime type, so each subclass searches for
      ' movements of its own type. The lookup depends on that being the only non-public instance
      ' method with this name.
      Dim func As MethodInfo = GetType(Movement).GetMethod("GetPreviousMovement", BindingFlags.NonPublic Or BindingFlags.Instance)
      Dim generic_func As MethodInfo = func.MakeGenericMethod(movementType)
      Return CType(generic_func.Invoke(Me, Nothing), Movement)
    End Function

    Public Overridable Property Acceleration As Double Implements IMotionParameters.Acceleration
      Get
        ' The base movement has no rate, and its setter discards the value.
        Return 0
      End Get
      Set(value As Double)
      End Set
    End Property

    Public Overridable Property Deceleration As Double Implements IMotionParameters.Deceleration
      Get
        ' By default deceleration mirrors acceleration.
        Return Acceleration
      End Get
      Set(value As Double)
        Acceleration = value
      End Set
    End Property

    Public Overridable Property Speed As Double Implements IMotionParameters.Speed
      Get
        Return 0
      End Get
      Set(value As Double)
      End Set
    End Property

    Public ReadOnly Property Stagehand As Stagehand
      Get
        Return _stagehand
      End Get
    End Property

    Public Overrides ReadOnly Property GroupingOrder As GoableGroupingOrder
      Get
        Return GoableGroupingOrder.Movement
      End Get
    End Property

    Public Overrides Sub UpdateTimeRemaining()
    End Sub

    Public Overrides Function UniquenessCheck(otherGoable As IGoable) As Boolean
      Dim otherMovement As Movement = TryCast(otherGoable, Movement)
      If otherMovement Is Nothing Then Return True
      ' Anything that is not a movement always counts as unique.
      Return Not otherMovement.Stagehand Is Me.Stagehand
    End Function

    'This completely stops all movements the stagehand may have. If this gets called from a 
    'LoadAndSoftStop strategy, the movement will get stuck and the user will be unable to restart it. 
    'In this case, this must be handled via code to properly end the state.
    Public Overrides Sub SoftStop()
      Stagehand.SoftStop()
    End Sub

    Public Overrides Sub ResetState()
      ' The state is ended as idle before the base reset runs.
      State.EndIdle()
      MyBase.ResetState()
    End Sub

    Public Overrides Function CalculateTotalTimeWithoutChild(childToIgnore As IGoable) As Double
      Return TotalTime
    End Function

    Public Overrides Function ShouldBeRemovedByStagehand(hand As Stagehand) As Boolean
      Return Me.Stagehand Is hand
    End Function

    Public Overrides Function ToString() As String
      ' Without a stagehand, a fixed label is returned instead of Name.
      If _stagehand Is Nothing Then Return "Movement"
      Return String.Format("{0}", Name)
    End Function

    Protected Function GetPreviousMovement(Of T As BaseGoable)() As T
      ' Search order: the same sequence first, then other top-level playback go triggers from
      ' highest Playback.Number down, then earlier cues.
      If Executor Is Nothing Then Return Nothing

      Dim seqStep As Sequence = GetExecutorOfType(Of Sequence)(Me)
      Dim curPrev As BaseGoable = Nothing
      If seqStep Is Nothing Then Return Nothing

      'search previous for a verty
      GetPreviousGoable(Of T)(Me, seqStep, curPrev)
      If TypeOf curPrev Is T Then Return CType(curPrev, T)

      'else search previous verties
      Dim playbackTriggersInTopLevel As List(Of PlaybackGoTrigger) = GetHead().GetChildrenOfType(Of PlaybackGoTrigger)().ToList()
      ' The trigger that owns this sequence is removed so it is not searched twice.
      playbackTriggersInTopLevel.Remove(CType(seqStep.Executor, PlaybackGoTrigger))
      Dim orderedPlaybackGoTriggersInTopLevel As List(Of PlaybackGoTrigger) = playbackTriggersInTopLevel.OrderBy(Function(seq) seq.Playback.Number).ToList()

      For i As Integer = orderedPlaybackGoTriggersInTopLevel.Count - 1 To 0 Step -1
        Dim result As T = GetLastOfType(Of T)(orderedPlaybackGoTriggersInTopLevel(i).Executee, Me)
        If result IsNot Nothing Then Return result
      Next

      'if it's a top level movement, just get previous cue in order
      Dim currentCue As Cue = TryCast(GetHead(), Cue)
      If currentCue Is Nothing Then Return Nothing
      Do Until currentCue.PreviousCue Is currentCue 'the very first cue's previous cue is itself, false out
        'nothing more to search, so false out of the loop
        currentCue = currentCue.PreviousCue
        Dim lastMovement As T = currentCue.GetLastMovement(Of T)(Me)
        If lastMovement IsNot Nothing Then Return lastMovement
      Loop

      Return Nothing 'no matching goables were found
    End Function

  End Class

End Namespace
