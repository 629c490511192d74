' Wraps one Sequence for the WPF view, exposing its head cue, display name, step count and state
' as bindable properties and keeping one SequenceStepVM for a single step of the sequence. The
' constructor wraps the first step if asked, then listens to the sequence's PropertyChanged and
' Children.CollectionChanged. Added steps each get a new step VM, and the last one becomes
' current. A removed current step is replaced by the first remaining one. The SequenceStepVM
' setter moves a child-collection listener to whichever step VM is current, and Dispose detaches
' all three subscriptions.
Imports System.Collections.Specialized
Imports System.ComponentModel
Imports System.Windows
Imports Zenletix.SpikemarkCore
Imports Zenletix.SpikemarkCore.Triggers
Imports Zenletix.SpikemarkWPF.ViewModels.Stagehands

Namespace ViewModels
    Public Class SequenceVM
        Inherits BaseGoableVM

#Region "Props"
        Private _BackingSequence As Sequence
        Public ReadOnly Property BackingSequence As Sequence
            Get
                Return _BackingSequence
            End Get
        End Property

        ''' <summary>
        ''' The head cue of a PlaybackGoTrigger that last ran the sequence takes precedence over the
        ''' sequence's own head. Either head must be a Cue, or DirectCast throws
        ''' InvalidCastException.
        ''' </summary>
        Public ReadOnly Property CueDescription As String
            Get
                If BackingSequence Is Nothing Then Return Nothing
                If BackingSequence.LastRunExecutor IsNot Nothing Then
                    Dim seqTrigger = TryCast(BackingSequence.LastRunExecutor, PlaybackGoTrigger)
                    If seqTrigger IsNot Nothing Then
                        Return DirectCast(seqTrigger.GetHead(), Cue).Description
                    End If
                End If
                Return DirectCast(BackingSequence.GetHead(), Cue).Description
            End Get
        End Property

        Public ReadOnly Property CueNumber As Decimal
            Get
                ' Nothing converted to Decimal is 0, so a missing sequence reads as cue 0 and
                ' CueNumberLabel gives "Cue 0".
                If BackingSequence Is Nothing Then Return Nothing
                Return DirectCast(BackingSequence.GetHead(), Cue).CueNumber
            End Get
        End Property
        Public ReadOnly Property CueNumberLabel As String
            Get
                Return $"Cue {CueNumber}"
            End Get
        End Property

        Public Property DisplayName As String
            Get
                Return BackingSequence.DisplayName
            End Get
            Set(value As String)
                ' DisplayNameVisible and CueNumberVisible are computed from DisplayName, so a
                ' rename must refresh them too or the view keeps showing the old choice.
                BackingSequence.DisplayName = value
                NotifyPropertyChanged(NameOf(DisplayName))
                NotifyPropertyChanged(NameOf(DisplayNameVisible))
                NotifyPropertyChanged(NameOf(CueNumberVisible))
            End Set
        End Property
        ''' <summary>
        ''' Always the opposite of CueNumberVisible: a non-empty name is shown instead of the cue
        ''' number, and an empty or missing name shows the number.
        ''' </summary>
        Public ReadOnly Property DisplayNameVisible As Visibility
            Get
                If (BackingSequence.DisplayName IsNot Nothing AndAlso BackingSequence.DisplayName <> "") Then
                    Return Visibility.Visible
                End If
                Return Visibility.Collapsed
            End Get
        End Property
        Public ReadOnly Property CueNumberVisible As Visibility
            Get
                If BackingSequence.DisplayName Is Nothing OrElse BackingSequence.DisplayName = "" Then
                    Return Visibility.Visible
                End If
                Return Visibility.Collapsed
            End Get
        End Property


        Private _sequenceStepVM As SequenceStepVM
        Public Property SequenceStepVM As SequenceStepVM
            Get
                Return _sequenceStepVM
            End Get
            Private Set(value As SequenceStepVM)
                ' Assigning the same instance again does nothing, so no handler is added twice and
                ' no notification is raised.
                If value IsNot _sequenceStepVM Then
                    'remove old CollectionChanged handler
                    If _sequenceStepVM IsNot Nothing Then
                        ' Detaching from the old step VM keeps a replaced step from still driving
                        ' TotalTimeLabelVisibility on this VM.
                        RemoveHandler _sequenceStepVM.ChildVMs.CollectionChanged, AddressOf HandleSequenceStepChildrenChanged
                    End If
                    _sequenceStepVM = value
                    'add CollectionChanged handler
                    If _sequenceStepVM IsNot Nothing Then
                        AddHandler _sequenceStepVM.ChildVMs.CollectionChanged, AddressOf HandleSequenceStepChildrenChanged
                    End If

                    NotifyPropertyChanged(NameOf(SequenceStepVM))
                End If
            End Set
        End Property

        Public ReadOnly Property StepsLabel As String
            Get
                If BackingSequence Is Nothing Then Return "0 Steps"

                ' Only children of type SequenceStep are counted, so 1 gives "1 Step" and 0 or 3
                ' give "0 Steps" and "3 Steps".
                Dim numSteps As Integer = BackingSequence.GetChildrenOfType(Of SequenceStep).Count()
                If numSteps = 1 Then
                    Return "1 Step"
                Else
                    Return $"{numSteps} Steps"
                End If
            End Get
        End Property

        Public ReadOnly Property TotalTimeLabelVisibility As Visibility
            Get
                If _sequenceStepVM Is Nothing Then Return Visibility.Collapsed
                ' Shown only when the current step VM holds two or more child VMs. With none or
                ' one it stays collapsed.
                If _sequenceStepVM.ChildVMs.Count <= 1 Then Return Visibility.Collapsed
                Return Visibility.Visible
            End Get
        End Property

#End Region 'Props

#Region "Funcs"
        Public Sub AddToFirstSequenceStep(addable As IAddableToSequenceStep)
            ' SequenceStepVM is read on the next line, so a step created here must already have
            ' been wrapped by the Add branch of HandleSequenceChildrenChanged.
            If BackingSequence.Children.Count = 0 Then BackingSequence.AddNewSequenceStep()
            addable.AddToSequenceStep(SequenceStepVM)
        End Sub

        Public Sub SetSequenceStep(seqStepVM As SequenceStepVM)
            If BackingSequence.Children.Count = 0 Then BackingSequence.AddNewSequenceStep()
            ' The given step VM's backing step is moved into the current step's backing step. The
            ' empty case is handled the same way as in AddToFirstSequenceStep.
            Me.SequenceStepVM.BackingSequenceStep.MoveStepToMe(seqStepVM.BackingSequenceStep, True)
        End Sub
#End Region 'Funcs

#Region "Methods"
        Public Sub New(sequence As Sequence, stagehandSource As IList(Of StagehandVM), pbManager As IPlaybackManager, Optional addChildren As Boolean = True)
            MyBase.New(sequence, stagehandSource, pbManager)
            _BackingSequence = sequence
            ' InitChildren runs before the listeners below are attached, so wrapping the first
            ' existing step raises no Add handling here.
            If addChildren Then Me.InitChildren()
            AddHandler DirectCast(BackingSequence, BaseComponent).PropertyChanged, AddressOf HandleSequencePropertyChanged
            AddHandler BackingSequence.Children.CollectionChanged, AddressOf HandleSequenceChildrenChanged
        End Sub

        Private Sub HandleSequencePropertyChanged(sender As Object, e As PropertyChangedEventArgs)
            Select Case e.PropertyName
                Case NameOf(Sequence.TotalTime)
                    ' Names are forwarded unchanged, so bindings to TotalTime and State resolve
                    ' against this VM's own properties of those names.
                    NotifyPropertyChanged(NameOf(Sequence.TotalTime))
                Case NameOf(Sequence.State)
                    NotifyPropertyChanged(NameOf(Sequence.State))
                    NotifyPropertyChanged(NameOf(StateBackgroundColor))
            End Select
        End Sub

        ''' <summary>
        ''' Only Add and Remove are handled. When several steps arrive in one Add, each gets a new
        ''' VM and the last one becomes current. On Remove, the current VM is replaced only if it
        ''' wraps a removed step, by a VM for the first remaining step, or cleared if none remain.
        ''' </summary>
        Private Sub HandleSequenceChildrenChanged(sender As Object, e As NotifyCollectionChangedEventArgs)
            Select Case e.Action
                Case NotifyCollectionChangedAction.Add
                    For Each seqStep As SequenceStep In e.NewItems
                        Dim stepVM As New SequenceStepVM(seqStep, StagehandVMSource, PlaybackManager)
                        Me.SequenceStepVM = stepVM
                    Next
                Case NotifyCollectionChangedAction.Remove
                    For Each seqStep As SequenceStep In e.OldItems
                        If SequenceStepVM IsNot Nothing AndAlso SequenceStepVM.BackingSequenceStep Is seqStep Then
                            SequenceStepVM = Nothing
                            InitChildren()
                        End If
                    Next
                    ' Runs after all removals, so the trigger link is dropped only once the last
                    ' step is gone.
                    DeleteEmptySequence()
            End Select
        End Sub

        Private Sub DeleteEmptySequence()
            If BackingSequence.Children.Count = 0 Then
                ' Only a PlaybackGoTrigger executor is detached by clearing its Executee. Any
                ' other executor, or none, is left as it is.
                Dim seqTrigger = TryCast(BackingSequence.Executor, PlaybackGoTrigger)
                If seqTrigger IsNot Nothing Then
                    seqTrigger.Executee = Nothing
                End If
            End If
        End Sub

        Private Sub HandleSequenceStepChildrenChanged(sender As Object, e As NotifyCollectionChangedEventArgs)
            ' TotalTimeLabelVisibility is the only value here that depends on the step's child
            ' count.
            NotifyPropertyChanged(NameOf(TotalTimeLabelVisibility))
        End Sub

        Private Sub InitChildren()
            ' With no steps this does nothing. On the Remove path SequenceStepVM was already
            ' cleared, so it stays Nothing.
            If BackingSequence.Children.Count > 0 Then
                Dim seqStep As SequenceStep = BackingSequence.Children(0)
                SequenceStepVM = New SequenceStepVM(seqStep, StagehandVMSource, PlaybackManager)
            End If
        End Sub

        Public Overrides Function ToString() As String
            ' For example, cue number 12.5 gives "Sequence for Cue 12.5 viewmodel".
            Return $"Sequence for {CueNumberLabel} viewmodel"
        End Function

        Public Overrides Sub Dispose()
            ' Removing the handlers stops the sequence and the current step VM from calling back
            ' into this VM, and from keeping it reachable through their event delegates.
            MyBase.Dispose()

            If BackingSequence IsNot Nothing Then
                RemoveHandler BackingSequence.PropertyChanged, AddressOf HandleSequencePropertyChanged
                RemoveHandler BackingSequence.Children.CollectionChanged, AddressOf HandleSequenceChildrenChanged
            End If
            If _sequenceStepVM IsNot Nothing Then
                RemoveHandler _sequenceStepVM.ChildVMs.CollectionChanged, AddressOf HandleSequenceStepChildrenChanged
            End If
        End Sub
#End Region 'Methods

    End Class

End Namespace
