' Abstract base for view models of items shown as children of a sequence step, wrapping a
' BaseGoable through BaseGoableVM and exposing brushes, labels and visibilities for data binding.
' Flag setters raise change notifications for the read-only properties computed from them, so the
' UI refreshes those derived values. Step, cue and playback labels are read on demand from the
' backing goable: the step number comes from its executor, directly or through a GroupMovement;
' the cue comes from GetHead; the playback comes from GetExecutorOfType. Brush properties with no
' value stored fall back to shared defaults from BaseGoableVM or to overridable step brushes.
Imports System.Windows
Imports System.Windows.Media
Imports Zenletix.SpikemarkCore
Imports Zenletix.SpikemarkCore.Movements
Imports Zenletix.SpikemarkCore.Triggers
Imports Zenletix.SpikemarkWPF.ViewModels.Stagehands

Namespace ViewModels
    Public MustInherit Class BaseSequenceStepChildVM
        Inherits BaseGoableVM

        ''' <summary>
        ''' Only this class can assign this private field, and it never does, so
        ''' IsSequenceStepChildVM returns True for every subclass.
        ''' </summary>
        Private _IsSequenceStepChildVM As Boolean = True

        ''' <summary>
        ''' Nothing here means the getter falls back to the shared stagehand border default;
        ''' assigning Nothing restores that fallback.
        ''' </summary>
        Private _borderBrush As Brush

        Private _isFirstNonTriggerSequenceStepChild As Boolean

        Private _isLastNonTriggerSequenceStepChild As Boolean

        Private _sequenceStepTotalTime As Double

        Private _stepHighlightBrush As Brush

        Public Sub New(ByVal backingGoable As BaseGoable, ByVal stagehandSource As IList(Of StagehandVM), ByVal pbManager As IPlaybackManager, Optional ByVal isReadOnly As Boolean = False)
            MyBase.New(backingGoable, stagehandSource, pbManager, isReadOnly)
        End Sub

        Public Overrides ReadOnly Property IsSequenceStepChildVM As Boolean
            Get
                Return Me._IsSequenceStepChildVM
            End Get
        End Property

        Public Property BorderBrush As Brush
            Get
                Dim result As Brush
                If Me._borderBrush Is Nothing Then
                    result = BaseGoableVM.DefaultStagehandBorderBrush
                Else
                    result = Me._borderBrush
                End If
                Return result
            End Get
            Set(value As Brush)
                ' This is a reference comparison, so a distinct brush with the same color still
                ' replaces the stored one and raises a notification.
                If value Is Me._borderBrush Then
                    Return
                End If
                Me._borderBrush = value
                MyBase.NotifyPropertyChanged("BorderBrush")
            End Set
        End Property

        Public Overrides Property IsFirstNonTriggerSequenceStepChild As Boolean
            Get
                Return Me._isFirstNonTriggerSequenceStepChild
            End Get
            Set(value As Boolean)
                If value <> Me._isFirstNonTriggerSequenceStepChild Then
                    Me._isFirstNonTriggerSequenceStepChild = value
                    MyBase.NotifyPropertyChanged("IsFirstNonTriggerSequenceStepChild")
                    ' SequenceStepNumberVisibility has no setter and is computed from this flag,
                    ' so it must be notified here or the step number would keep its old
                    ' visibility.
                    MyBase.NotifyPropertyChanged("SequenceStepNumberVisibility")
                End If
            End Set
        End Property

        Public Overrides Property IsLastNonTriggerSequenceStepChild As Boolean
            Get
                Return Me._isLastNonTriggerSequenceStepChild
            End Get
            Set(value As Boolean)
                If value <> Me._isLastNonTriggerSequenceStepChild Then
                    Me._isLastNonTriggerSequenceStepChild = value
                    MyBase.NotifyPropertyChanged("IsLastNonTriggerSequenceStepChild")
                    ' TotalTimeVisibility is derived from this flag, so bindings to it are
                    ' refreshed here.
                    MyBase.NotifyPropertyChanged("TotalTimeVisibility")
                End If
            End Set
        End Property

        Public ReadOnly Property TotalTimeVisibility As Visibility
            Get
                Dim result As Visibility
                ' Only the child flagged as last non-trigger shows the step's total time, so the
                ' total appears once per step.
                If Not Me.IsLastNonTriggerSequenceStepChild Then
                    result = Visibility.Collapsed
                Else
                    result = Visibility.Visible
                End If
                Return result
            End Get
        End Property

        Public ReadOnly Property SequenceStepTotalTimeLabel As String
            Get
                ' "F1" rounds to one decimal using the current culture, so 12.34 becomes "12.3s"
                ' and the decimal separator follows the user's locale.
                Return String.Format("{0}s", Me.SequenceStepTotalTime.ToString("F1"))
            End Get
        End Property

        Public ReadOnly Property SequenceStepNumberVisibility As Visibility
            Get
                Dim result As Visibility
                If Not Me.IsFirstNonTriggerSequenceStepChild Then
                    result = Visibility.Collapsed
                Else
                    result = Visibility.Visible
                End If
                Return result
            End Get
        End Property

        Public Property SequenceStepTotalTime As Double
            Get
                Return Me._sequenceStepTotalTime
            End Get
            Set(value As Double)
                ' Doubles.AreEqual with a 0.1 tolerance decides whether the new value counts as
                ' unchanged; in that case the old value is kept and neither the time nor its label
                ' is notified.
                If Doubles.AreEqual(value, Me._sequenceStepTotalTime, 0.1) Then
                    Return
                End If
                Me._sequenceStepTotalTime = value
                MyBase.NotifyPropertyChanged("SequenceStepTotalTime")
                ' The label is formatted from the time, so it is notified together with it.
                MyBase.NotifyPropertyChanged("SequenceStepTotalTimeLabel")
            End Set
        End Property

        ''' <summary>
        ''' This and the next two brushes are overridable defaults; StepHighlightBrush also falls
        ''' back to this one.
        ''' </summary>
        Public Overridable ReadOnly Property StepBackgroundBrush As Brush
            Get
                Return BaseGoableVM.DefaultSequenceStepBackgroundBrush
            End Get
        End Property

        Public Overridable ReadOnly Property StepForegroundBrush As Brush
            Get
                Return BaseGoableVM.DefaultSequenceStepForegroundBrush
            End Get
        End Property

        Public Overridable ReadOnly Property StepLegendBrush As Brush
            Get
                Return BaseGoableVM.DefaultSequenceStepLegendBrush
            End Get
        End Property

        Public Property StepHighlightBrush As Brush
            Get
                Dim stepBackgroundBrush As Brush
                ' When no highlight has been set, or it was reset to Nothing, the highlight shows
                ' the step background brush.
                If Me._stepHighlightBrush Is Nothing Then
                    stepBackgroundBrush = Me.StepBackgroundBrush
                Else
                    stepBackgroundBrush = Me._stepHighlightBrush
                End If
                Return stepBackgroundBrush
            End Get
            Set(value As Brush)
                If value Is Me._stepHighlightBrush Then
                    Return
                End If
                Me._stepHighlightBrush = value
                MyBase.NotifyPropertyChanged("StepHighlightBrush")
            End Set
        End Property

        Public Overridable ReadOnly Property StepNumber As Integer
            Get
                Dim result As Integer
                ' The step is looked up in order: an executor that is a SequenceStep, then a
                ' GroupMovement executor whose own executor is a SequenceStep. Only that single
                ' level of grouping is searched, and any other executor yields 0.
                Dim executor As SequenceStep = TryCast(Me.BackingGoable.Executor, SequenceStep)
                If executor IsNot Nothing Then
                    result = executor.StepNumber
                Else
                    Dim groupExecutor As GroupMovement = TryCast(Me.BackingGoable.Executor, GroupMovement)
                    If groupExecutor Is Nothing Then
                        result = 0
                    Else
                        executor = TryCast(groupExecutor.Executor, SequenceStep)
                        result = If(executor Is Nothing, 0, executor.StepNumber)
                    End If
                End If
                Return result
            End Get
        End Property

        Public Overridable ReadOnly Property StepLabel As String
            Get
                ' When no step is found this reads "Step 0".
                Return String.Format("Step {0}", Me.StepNumber)
            End Get
        End Property

        Public Overridable ReadOnly Property CueLabel As String
            Get
                Dim result As String
                ' When the object from GetHead is not a Cue, both cue properties return an empty
                ' string rather than Nothing.
                Dim head As Cue = TryCast(Me.BackingGoable.GetHead(), Cue)
                If head Is Nothing Then
                    result = ""
                Else
                    result = String.Format("Cue #{0}", head.CueNumber)
                End If
                Return result
            End Get
        End Property

        Public Overridable ReadOnly Property CueDescription As String
            Get
                Dim result As String
                Dim head As Cue = TryCast(Me.BackingGoable.GetHead(), Cue)
                If head Is Nothing Then
                    result = ""
                Else
                    result = head.Description
                End If
                Return result
            End Get
        End Property

        Public Overridable ReadOnly Property PlaybackColor As Brush
            Get
                Dim result As Brush
                ' A result of Nothing means the goable has no playback go trigger, and the color
                ' is then Nothing as well.
                Dim goTrigger As PlaybackGoTrigger = Me.BackingGoable.GetExecutorOfType(Of PlaybackGoTrigger)(Me.BackingGoable)
                If goTrigger Is Nothing Then
                    result = Nothing
                Else
                    ' BrushConverter parses a color string such as a hex value or a named color,
                    ' and it throws if the stored string cannot be parsed. A new converter is
                    ' created on every read.
                    result = DirectCast((New BrushConverter()).ConvertFromString(goTrigger.Playback.Color), Brush)
                End If
                Return result
            End Get
        End Property

        Public Overridable ReadOnly Property PlaybackLabel As String
            Get
                Dim str As String
                Dim goTrigger As PlaybackGoTrigger = Me.BackingGoable.GetExecutorOfType(Of PlaybackGoTrigger)(Me.BackingGoable)
                If goTrigger Is Nothing Then
                    ' Unlike the cue properties, this returns Nothing when there is no trigger.
                    ' Otherwise a playback numbered 4 gives "P4".
                    str = Nothing
                Else
                    str = String.Format("P{0}", goTrigger.Playback.Number)
                End If
                Return str
            End Get
        End Property
    End Class
End Namespace
