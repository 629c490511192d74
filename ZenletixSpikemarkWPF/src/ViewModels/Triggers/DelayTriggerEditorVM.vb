' Edits a delay trigger in seconds while its view model stores milliseconds. For example, DelayMs
' 1500 loads as 1.5, and saving 2.25 writes 2250. The setter ignores values that Doubles.AreEqual,
' with tolerance 0.001, treats as unchanged.
Imports Zenletix.SpikemarkCore

Namespace ViewModels.Triggers
    Public Class DelayTriggerEditorVM : Inherits BaseTriggerEditorVM
        Public ReadOnly Property BackingDelayTriggerVM As DelayTriggerVM

        Public Sub New(ByVal triggerVM As DelayTriggerVM)
            MyBase.New(triggerVM)

            _BackingDelayTriggerVM = triggerVM
            ' This goes through the property setter, so the first load is compared against the
            ' field's default of 0.
            Me.DelaySeconds = triggerVM.DelayMs / 1000.0
        End Sub

        Private _delaySeconds As Double
        Public Property DelaySeconds As Double
            Get
                Return Me._delaySeconds
            End Get
            Set(value As Double)
                If Doubles.AreEqual(value, _delaySeconds, 0.001) = False Then
                    Me._delaySeconds = value
                    Me.NotifyPropertyChanged(NameOf(DelaySeconds))
                End If
            End Set
        End Property

        Public Overrides ReadOnly Property TriggerTypeLabel As String
            Get
                Return "Delay Trigger"
            End Get
        End Property

        Public Overrides Sub CancelChanges()
            Me.DelaySeconds = Me.BackingDelayTriggerVM.DelayMs / 1000.0
        End Sub

        Public Overrides Sub SaveChanges()
            ' Changes reach the trigger only here; CancelChanges just reloads the seconds from
            ' DelayMs.
            Me.BackingDelayTriggerVM.DelayMs = Me.DelaySeconds * 1000.0
        End Sub
    End Class
End Namespace
