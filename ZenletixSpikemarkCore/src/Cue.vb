Imports System.ComponentModel
Imports Zenletix.SpikemarkCore.GoableCollections
Imports Zenletix.SpikemarkCore.GoableStates
Imports Zenletix.SpikemarkCore.GoableStates.Strategies
Imports Zenletix.SpikemarkCore.Movements
Imports Zenletix.SpikemarkCore.Triggers
Imports ZENLETIX.Logging
Imports Microsoft.Win32

''' <summary>
''' A cue sits in a doubly linked chain of cues, and each end of the chain is the cue whose link
''' points back to itself.
''' </summary>
Public Class Cue
    Inherits BaseGoable

    Private Const DEFAULT_CUE_COLOR As String = "#4d4d4d"

    Public Const INVALID_CUE_NOTE_CHARACTER As String = "&"

    Public Sub New(number As Double)
        Me.New(number, Guid.NewGuid)
    End Sub

    Public Sub New(number As Double, guid As Guid)
        MyBase.New(New CueExecuteeCollection, guid)
        ' Both links start as self-references before CueNumber is assigned, because the number
        ' check walks the chain and needs a lone cue to count as both ends.
        _previousCue = Me
        _nextCue = Me
        ' The backing field starts at 0, so a number of 0 is taken as unchanged and skips both
        ' validation and the dirty flag.
        Me.CueNumber = number
        Me.State = New Idle(Me, New GoableExecutorStrategy(Me))
        _color = Me.GetDefaultCueColor
    End Sub

    Public ReadOnly Property Children() As CueExecuteeCollection
        Get
            Return Executees
        End Get
    End Property

    ''' <summary>
    ''' This is shared and writable, so changing it alters duplicate detection for every cue at
    ''' once.
    ''' </summary>
    Public Shared CUE_NUMBER_TOLERANCE As Double = 0.0001

    Private _cueNumber As Double
    Public Property CueNumber As Double
        Get
            Return _cueNumber
        End Get
        Set(value As Double)
            ' A number within the tolerance of the current one counts as no change. A number that
            ' matches another cue is logged and dropped, and no exception is thrown.
            If (Not Doubles.AreEqual(value, _cueNumber, CUE_NUMBER_TOLERANCE)) Then
                If (Not IsValidCueNumber(value)) Then
                    ActivityLog.LogError(Me, $"Can't set cue number to {value}")
                    Return
                End If
                _cueNumber = value
                IsDirty = True

                NotifyPropertyChanged(NameOf(CueNumber))
            End If
        End Set
    End Property

    Public Overrides ReadOnly Property Name() As String
        Get
            Return $"Cue #{_cueNumber}"
        End Get
    End Property

    Public Overrides ReadOnly Property GroupingOrder As GoableGroupingOrder
        Get
            Return GoableGroupingOrder.Cue
        End Get
    End Property

    Private _description As String = ""
    Public Property Description As String
        Get
            Return _description
        End Get
        Set(value As String)
            If (value <> _description) Then
                _description = value
                IsDirty = True
                NotifyPropertyChanged(NameOf(Description))
            End If
        End Set
    End Property

    Private _notes As String = ""
    Public Property Notes As String
        Get
            Return _notes
        End Get
        Set(value As String)
            ' Nothing passes this check. In VB, Nothing compares equal to "", so clearing empty
            ' notes raises no change.
            If (value IsNot Nothing AndAlso value.Contains(INVALID_CUE_NOTE_CHARACTER)) Then
                Throw New InvalidOperationException($"Notes cannot contain the {INVALID_CUE_NOTE_CHARACTER} character.")
            End If
            If (value <> _notes) Then
                _notes = value
                IsDirty = True
                NotifyPropertyChanged(NameOf(Notes))
            End If
        End Set
    End Property

    Private _color As String = DEFAULT_CUE_COLOR
    Public Property Color As String
        Get
            Return _color
        End Get
        Set(value As String)
            If (value <> _color) Then
                Try
                    ' The parsed brush is only used to validate the string. Unparsable values, or
                    ' ones that are not a solid colour, are logged and the old colour is kept.
                    Dim myBrushConverter As New System.Windows.Media.BrushConverter()
                    Dim myBrush = CType(myBrushConverter.ConvertFromString(value), System.Windows.Media.SolidColorBrush)
                Catch ex As Exception
                    ActivityLog.LogError(Me, $"Invalid color string {value}")
                    Return
                End Try
                _color = value
                IsDirty = True
                NotifyPropertyChanged(NameOf(Color))
            End If
        End Set
    End Property

    Public Overrides Property TotalTime As Double
        Get
            ' Prepend(0) makes a cue with no children report 0 instead of throwing on Max of an
            ' empty sequence.
            Return Me.Executees.Select(
                Function(child)
                    Return child.TotalTime
                End Function).Select(
                    Function(childTotalTime)
                        Return childTotalTime
                    End Function).Prepend(0).Max()
        End Get
        Set(value As Double)
            ' do nothing - this value is calculated dynamically based on the complete end times of the children
        End Set
    End Property

    Private _previousCue As Cue = Nothing
    Public Property PreviousCue() As Cue
        Get
            Return _previousCue
        End Get
        Set(value As Cue)
            If value IsNot _previousCue Then
                _previousCue = value
                IsDirty = True
                ' Motor moves depend on the position left by the previous cue, so relinking
                ' backwards recalculates them.
                UpdateChildMoves()
                NotifyPropertyChanged(NameOf(PreviousCue))
            End If
        End Set
    End Property

    Private _nextCue As Cue = Nothing
    Public Property NextCue() As Cue
        Get
            Return _nextCue
        End Get
        Set(value As Cue)
            If value IsNot _nextCue Then
                _nextCue = value
                IsDirty = True
                NotifyPropertyChanged(NameOf(NextCue))
            End If
        End Set
    End Property

    Private _TimeRemaining As Double
    Public Overrides ReadOnly Property TimeRemaining As Double
        Get
            Return _TimeRemaining
        End Get
    End Property

    ''' <summary>
    ''' Counts runs across all cues, so every run gets its own id.
    ''' </summary>
    Private Shared _runIdCounter As Integer = 0
    Private _runId As Integer = 0
    ''' <summary>
    ''' Set while ResetState runs. A load starts with that reset, and the idle it passes through
    ''' is no status of the cue, so Status is not raised for it.
    ''' </summary>
    Private _isResetting As Boolean = False

    ''' <summary>
    ''' The cue number under the name cue links and actions use.
    ''' </summary>
    Public ReadOnly Property ID As Double
        Get
            Return CueNumber
        End Get
    End Property

    ''' <summary>
    ''' The cue's state in movement status terms; it changes with State.
    ''' </summary>
    Public ReadOnly Property Status As MovementStateEnum
        Get
            If State Is Nothing OrElse State.IsIdle Then Return MovementStateEnum.unloaded
            If State.IsPartiallyLoaded Then Return MovementStateEnum.partiallyLoaded
            If State.IsLoaded Then Return MovementStateEnum.loaded
            If State.IsRunning Then Return MovementStateEnum.running
            If State.IsComplete Then Return MovementStateEnum.complete
            If State.IsFaulted Then Return MovementStateEnum.faulted
            Return MovementStateEnum.inactive
        End Get
    End Property

    ''' <summary>
    ''' Identifies the latest run of this cue. Run gives it a new value.
    ''' </summary>
    Public ReadOnly Property RunId As Integer
        Get
            Return _runId
        End Get
    End Property

    ''' <summary>
    ''' Runs the loaded cue: each playback on which one of this cue's go triggers is armed gets
    ''' its go.
    ''' </summary>
    Public Sub Run()
        _runId = Threading.Interlocked.Increment(_runIdCounter)
        For Each pbGoTrigger In Children.OfType(Of PlaybackGoTrigger)().ToList()
            If pbGoTrigger.Playback.ArmedPlaybackGoTrigger Is pbGoTrigger Then pbGoTrigger.Playback.Go()
        Next
    End Sub

    Public Function AddNewPlaybackGoTrigger(playback As Playback) As PlaybackGoTrigger
        Dim triggeredSequence As New Sequence
        ' The sequence gets its number before the trigger wraps it, so the trigger never sees an
        ' unnumbered sequence.
        triggeredSequence.SequenceNumber = triggeredSequence.GetNextSequenceNumber
        Dim pbGoTrigger As New PlaybackGoTrigger(playback, Me, triggeredSequence, New IndependentExecutionStrategy(triggeredSequence))
        Executees.Add(pbGoTrigger)
        Return pbGoTrigger
    End Function

    Public Sub DuplicateAndAddToMe(playbackTriggerToDuplicate As PlaybackGoTrigger)
        Dim newPbGoTrigger As PlaybackGoTrigger = CType(playbackTriggerToDuplicate.Duplicate(Nothing), PlaybackGoTrigger)
        ' The copy is detached from its source cue, and this cue becomes its executor before it is
        ' added.
        newPbGoTrigger.Executor = Me
        Me.Executees.Add(newPbGoTrigger)
        CType(newPbGoTrigger.Executee, Sequence).RenumberSteps()
        ' New moves change the positions that later cues start from, so the whole chain is
        ' recalculated, not just this cue.
        Me.UpdateAllMotorMovementTimes()
    End Sub

    Public Overrides Sub Load()
        ' An empty cue keeps its state and is not loaded.
        If Children.Count() = 0 Then Return
        ResetState()
        For Each childMotorMove In GetChildrenOfType(Of MotorMovement)()
            ' One motor in a soft-stopping state faults the cue and skips the base load entirely.
            If (childMotorMove.Motor.IsSoftStoppingState) Then
                Me.State = New Faulted(Me, New GoableExecutorStrategy(Me))
                Return
            End If
        Next
        MyBase.Load()
        Me.State.EndLoad()
    End Sub

    Public Overrides Sub Unload()
        MyBase.Unload()
        Me.State.EndUnload()
        ' A cue that is still running keeps its state after unloading.
        If Me.State.IsRunning = False Then
            ResetState()
        End If
    End Sub

    Public Overrides Sub Go()
        ' do nothing here, because cues don't actually do anything. The children of cues will handle
        ' going.
    End Sub

    Public Overrides Sub CopyFrom(otherGoable As IGoable)
        Dim otherCue As Cue = CType(otherGoable, Cue)
        Me.Description = otherCue.Description
        Me.Color = otherCue.Color
        Me.Notes = otherCue.Notes
    End Sub

    Public Overrides Function Duplicate(Optional newExecutor As IGoable = Nothing) As IGoable
        ' The copy gets number 0 and its own one-cue chain. Callers must renumber and link it.
        Dim newCue As New Cue(0)

        ' add copies of all of the playback go triggers contained in this cue
        For Each pbGoTrigger In Me.Executees
            Dim newPbGoTrigger As PlaybackGoTrigger = CType(pbGoTrigger.Duplicate(Nothing), PlaybackGoTrigger)
            newPbGoTrigger.Executor = newCue
            newCue.Executees.Add(newPbGoTrigger)
            CType(newPbGoTrigger.Executee, Sequence).RenumberSteps()
        Next

        ' copy properties
        newCue.CopyFrom(Me)

        Return newCue
    End Function

    Public Function GetLastMotorMovement(comparisonMove As MotorMovement) As MotorMovement
        ' Triggers are ordered by playback number and searched from the highest down, so later
        ' playbacks win. Nothing is returned when no trigger holds a match.
        Dim allSeqTriggers = Me.GetHead().GetChildrenOfType(Of PlaybackGoTrigger).ToList()
        Dim sortedSeqTriggers As List(Of PlaybackGoTrigger) = allSeqTriggers.OrderBy(Function(seq) seq.Playback.Number).ToList()
        For iPlaybackTrigger = sortedSeqTriggers.Count - 1 To 0 Step -1
            Dim mostRecentMovement As MotorMovement = GetLastOfType(Of MotorMovement)(CType(sortedSeqTriggers(iPlaybackTrigger).Executee, BaseGoable), comparisonMove)
            If (mostRecentMovement IsNot Nothing) Then
                Return mostRecentMovement
            End If
        Next
        Return Nothing
    End Function

    Public Function GetLastMovement(Of T As BaseGoable)(comparisonMove As BaseGoable) As T
        Dim allSeqTriggers = Me.GetHead().GetChildrenOfType(Of PlaybackGoTrigger).ToList()
        Dim sortedSeqTriggers As List(Of PlaybackGoTrigger) = allSeqTriggers.OrderBy(Function(seq) seq.Playback.Number).ToList()
        For iPlaybackTrigger = sortedSeqTriggers.Count - 1 To 0 Step -1
            Dim mostRecentMovement As T = GetLastOfType(Of T)(CType(sortedSeqTriggers(iPlaybackTrigger).Executee, BaseGoable), comparisonMove)
            If (mostRecentMovement IsNot Nothing) Then
                Return mostRecentMovement
            End If
        Next
        Return Nothing
    End Function

    Public Function GetAllUniqueFirstMovements() As List(Of Movement)
        Dim firstMovements As New Dictionary(Of Stagehand, Movement)
        ' First get all of the playback triggers and order them by their PB number (since this is the order that 
        ' playbacks are run in)
        Dim allSeqTriggers As List(Of PlaybackGoTrigger) = Me.GetHead().GetChildrenOfType(Of PlaybackGoTrigger).ToList()
        Dim sortedSeqTriggers As List(Of PlaybackGoTrigger) = allSeqTriggers.OrderBy(Function(seq) seq.Playback.Number).ToList()
        For Each playbackTrigger In sortedSeqTriggers
            ' Next, get the sequence steps in this playback trigger. Sort them by their sequence step number (as this 
            ' is the order they're run in)
            For Each sequenceStep In Me.GetOrderedListOfGoables(Of SequenceStep)(playbackTrigger)
                For Each move In sequenceStep.Children
                    Dim childMovement = TryCast(move, Movement)
                    If (childMovement IsNot Nothing) Then
                        ' Only the first movement per stagehand in run order is kept. Non-movement
                        ' children are skipped.
                        If Not firstMovements.ContainsKey(childMovement.Stagehand) Then
                            firstMovements.Add(childMovement.Stagehand, childMovement)
                        End If
                    End If
                Next
            Next
        Next
        Return firstMovements.Values.ToList
    End Function

    Public Function GetPlaybacks() As SortedSet(Of Playback)
        ' A SortedSet needs Playback to be orderable and silently drops duplicates. The cast
        ' throws if any child is not a PlaybackGoTrigger.
        Dim allPlaybacks As New SortedSet(Of Playback)
        For Each child In Children
            Dim seqGoTrigger As PlaybackGoTrigger = CType(child, PlaybackGoTrigger)
            allPlaybacks.Add(seqGoTrigger.Playback)
        Next
        Return allPlaybacks
    End Function

    Public Function RemovePlayback(pbNumber As Integer) As PlaybackGoTrigger
        ' Only the first trigger with that playback number is removed. Nothing is returned when
        ' none matches.
        Dim playbackTriggerToRemove As PlaybackGoTrigger = GetChildrenOfType(Of PlaybackGoTrigger).FirstOrDefault(
            Function(pb)
                Return pb.Playback.Number = pbNumber
            End Function)
        If (playbackTriggerToRemove Is Nothing) Then
            Return Nothing
        Else
            Executees.Remove(playbackTriggerToRemove)
            ActivityLog.LogInfo(Me, $"Removed playback {pbNumber} from cue {CueNumber}")
            Return playbackTriggerToRemove
        End If
    End Function

    ''' <summary>
    ''' This cue's own number is included, so passing the current number returns False. The setter
    ''' avoids that by returning early on an unchanged value. With a tolerance of 0.0001, 1.00005
    ''' clashes with an existing 1.0.
    ''' </summary>
    Public Function IsValidCueNumber(number As Double) As Boolean
        ' Check to see if the new number is in the list of cues. First find the upper end of the list
        Dim testCue = Me

        ' traverse the list, if the number is *exactly* the same as a number in the list,
        ' return false
        While (testCue IsNot testCue.NextCue)
            If (Doubles.AreEqual(testCue.CueNumber, number, Cue.CUE_NUMBER_TOLERANCE)) Then
                Return False
            End If
            testCue = testCue.NextCue
        End While

        ' The comparison immediately above won't have checked the endpoint of the list
        If (Doubles.AreEqual(testCue.CueNumber, number, Cue.CUE_NUMBER_TOLERANCE)) Then
            Return False
        End If

        ' Now traverse the list in the backward direction, starting with the current cue
        testCue = Me
        While (testCue IsNot testCue.PreviousCue)
            If (Doubles.AreEqual(testCue.CueNumber, number, Cue.CUE_NUMBER_TOLERANCE)) Then
                Return False
            End If
            testCue = testCue.PreviousCue
        End While

        ' The lower end of the traversal above won't have checked the endpoint of the list
        If (Doubles.AreEqual(testCue.CueNumber, number, Cue.CUE_NUMBER_TOLERANCE)) Then
            Return False
        End If

        ' If we made it here, then the number is unique
        Return True
    End Function

    Public Sub UpdateAllMotorMovementTimes()
        ' Traverse forward from root cue to end cue. Calculate the total time of each cue. Save 
        ' that as the start time of the next cue.
        Dim currentCue = PreviousCue
        While (currentCue.NextCue IsNot currentCue)
            currentCue = currentCue.NextCue
            currentCue.UpdateChildMoves()
        End While
        UpdateChildMoves()
    End Sub

    Public Function ContainsPlayback(playback As Playback) As Boolean
        Return GetChildrenOfType(Of PlaybackGoTrigger).Any(Function(pbTrigger)
                                                               ' This matches by reference, not by playback number.
                                                               Return pbTrigger.Playback Is playback
                                                           End Function)
    End Function

    Public Function GetFinalMovements() As Dictionary(Of Stagehand, Movement)
        Dim finalMovements As New Dictionary(Of Stagehand, Movement)
        ' First get all of the playback triggers and order them by their PB number (since this is the order that 
        ' playbacks are run in)
        Dim allSeqTriggers As List(Of PlaybackGoTrigger) = Me.GetChildrenOfType(Of PlaybackGoTrigger).ToList()
        Dim sortedSeqTriggers As List(Of PlaybackGoTrigger) = allSeqTriggers.OrderBy(Function(seq) seq.Playback.Number).ToList()
        For Each playbackTrigger In sortedSeqTriggers
            ' Next, get the sequence steps in this playback trigger. Sort them by their sequence step number (as this 
            ' is the order they're run in)
            For Each sequenceStep In Me.GetOrderedListOfGoables(Of SequenceStep)(playbackTrigger)
                For Each move In sequenceStep.Children
                    Dim childMovement = TryCast(move, Movement)
                    If (childMovement IsNot Nothing) Then
                        ' A later movement overwrites an earlier one, so each stagehand maps to
                        ' its last movement in run order. Unlike the search methods above, this
                        ' only looks at this cue's own triggers.
                        finalMovements(childMovement.Stagehand) = childMovement
                    End If
                Next
            Next
        Next
        Return finalMovements
    End Function

    Public Overrides Property IsDirty As Boolean
        Get
            Return MyBase.IsDirty
        End Get
        Set(value As Boolean)
            MyBase.IsDirty = value
        End Set
    End Property

    Protected Overrides Sub ChildIsDirtyChanged(sender As IPersistable)
        MyBase.ChildIsDirtyChanged(sender)
    End Sub

    Protected Overrides Sub NotifyPropertyChanged(<System.Runtime.CompilerServices.CallerMemberName> Optional propertyName As String = "")
        MyBase.NotifyPropertyChanged(propertyName)
        ' Status is read from State, so it changes with it.
        If propertyName = NameOf(State) AndAlso Not _isResetting Then MyBase.NotifyPropertyChanged(NameOf(Status))
    End Sub

    Public Overrides Sub ResetState()
        _isResetting = True
        Try
            MyBase.ResetState()
        Finally
            _isResetting = False
        End Try
    End Sub

    Protected Overrides Function RecursivePreviousNodeSearchCriteriaMatch(other As BaseGoable) As Boolean
        ' This matches only this exact instance, by reference.
        Return other Is Me
    End Function

    Protected Overrides Sub CalculateState()
        MyBase.CalculateState()
        Dim sequences = Me.GetChildrenOfType(Of Sequence).ToList()
        ' All() is True on an empty list, so a cue with no sequences counts as faulted, completed
        ' and idle at once.
        Dim allFaulted As Boolean = sequences.All(Function(child) child.State.IsFaulted)
        Dim anyRunning As Boolean = sequences.Any(Function(child) child.State.IsRunning)
        Dim allCompleted As Boolean = sequences.All(Function(child) child.State.IsComplete Or child.State.IsIdle)
        Dim allIdle = sequences.All(Function(child) child.State.IsIdle)
        Dim anyChildRunning As Boolean = Me.Children.Any(Function(child) child.State.IsRunning)
        If (Not State.IsRunning) Then
            ' And binds tighter than Or, so Not allFaulted only qualifies the all-idle branch.
            If (Me.Children.All(Function(child) child.State.IsRunning) Or Me.Children.All(Function(child) child.State.IsIdle) And Not allFaulted) Then
                State.EndIdle()
            End If
            If allIdle Then
                State.EndIdle()
            End If
        End If
        ' The End calls below run in this order, so when several conditions hold, the later
        ' transitions are applied last.
        If (allCompleted And Not anyChildRunning) Then
            State.EndComplete()
        End If
        If (allFaulted) Then State.EndFault()
        If (anyRunning) Then State.EndGo()
        If (State.IsLoaded And Not anyChildRunning) Then State.EndUnload()
    End Sub

    Protected Overrides Sub ChildStateChanged(sender As IGoable)
        Me.CalculateState()
    End Sub

    Private Sub UpdateChildMoves()
        For Each motorMove As MotorMovement In Me.GetChildrenOfType(Of MotorMovement)()
            motorMove.PreviousMovementPositionChanged()
        Next
    End Sub

    Private Function GetDefaultCueColor() As String
        Try
            Dim regKey As RegistryKey = Registry.CurrentUser.OpenSubKey(Authorization.REGISTRY_PATH, False)
            ' A missing key makes OpenSubKey return Nothing, and the resulting
            ' NullReferenceException falls back to the default. A missing value returns the
            ' default directly.
            Dim cueColor As String = CType(regKey.GetValue(Authorization.DEFAULT_CUE_COLOR_REGISTER_NAME, DEFAULT_CUE_COLOR), String)
            regKey.Close()
            Return cueColor
        Catch ex As NullReferenceException
            Return DEFAULT_CUE_COLOR
        End Try
    End Function

    Public Overrides Function ToString() As String
        Return $"Cue {CueNumber}"
    End Function

End Class
