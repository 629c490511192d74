' Edits which effect device and which input number a fx input trigger watches. The editor keeps
' pending copies in WatchFx and WatchInput. CancelChanges, which the constructor also uses for
' setup, reloads them from the trigger view model. SaveChanges writes them straight to the core
' trigger and logs any value that actually changed. Fxs offers, as choices, the FxVM entries of
' the trigger's stagehand list.
Imports System.Collections.ObjectModel
Imports Zenletix.SpikemarkCore
Imports Zenletix.SpikemarkWPF.ViewModels.Stagehands

Namespace ViewModels.Triggers
    Public Class FxInputTriggerEditorVM : Inherits BaseTriggerEditorVM
        Public ReadOnly Property BackingFxInputTriggerVM As FxInputTriggerVM

        Public ReadOnly Property Fxs As ObservableCollection(Of FxVM)

        ''' <summary>
        ''' Fxs lists the effect devices of the trigger's stagehand list; the fields start from the
        ''' trigger's values.
        ''' </summary>
        Public Sub New(ByVal triggerVM As FxInputTriggerVM)
            MyBase.New(triggerVM)

            _BackingFxInputTriggerVM = triggerVM
            ' A Nothing stagehand source gives an empty choice list; OfType drops every stagehand
            ' that is not an FxVM.
            _Fxs = New ObservableCollection(Of FxVM)(If(triggerVM.StagehandVMSource, New List(Of StagehandVM)).OfType(Of FxVM))
            ' Reusing CancelChanges makes the initial field values the same as the values restored
            ' on cancel.
            CancelChanges()
        End Sub

        Private _watchInput As Integer
        Public Property WatchInput As Integer
            Get
                Return Me._watchInput
            End Get
            Set(value As Integer)
                ' Inputs are clamped to 1 through 4; for example, 0 becomes 1 and 7 becomes 4.
                If value < 1 Then value = 1
                If value > 4 Then value = 4
                If Me._watchInput <> value Then
                    Me._watchInput = value
                    Me.NotifyPropertyChanged(NameOf(WatchInput))
                End If
            End Set
        End Property

        Private _watchFx As FxVM
        Public Property WatchFx As FxVM
            Get
                Return Me._watchFx
            End Get
            Set(value As FxVM)
                If Me._watchFx IsNot value Then
                    Me._watchFx = value
                    Me.NotifyPropertyChanged(NameOf(WatchFx))
                End If
            End Set
        End Property

        Public Overrides Sub SaveChanges()
            'force update of backing trigger
            Dim oldFx = Me.BackingFxInputTriggerVM.BackingFxInputTrigger.Fx

            Dim oldInput = Me.BackingFxInputTriggerVM.BackingFxInputTrigger.WatchInput
            ' The value is written to the core trigger rather than to the trigger view model.
            Me.BackingFxInputTriggerVM.BackingFxInputTrigger.WatchInput = Me.WatchInput

            ' The comparison uses the value the trigger holds after the assignment, so a log entry
            ' is written only when the stored input really differs.
            If oldInput <> Me.BackingFxInputTriggerVM.BackingFxInputTrigger.WatchInput Then
                ZENLETIX.Logging.ActivityLog.LogTrace("Update fx input trigger", String.Format("Changed input from {0} to {1}", oldInput, Me.BackingFxInputTriggerVM.BackingFxInputTrigger.WatchInput))
            End If

            ' With no fx selected, the trigger's current Fx is left as it is; clearing the
            ' selection is never saved.
            If Me.WatchFx IsNot Nothing Then
                Me.BackingFxInputTriggerVM.BackingFxInputTrigger.Fx = Me.WatchFx.BackingFx

                If oldFx IsNot Me.BackingFxInputTriggerVM.BackingFxInputTrigger.Fx Then
                    ZENLETIX.Logging.ActivityLog.LogTrace("Update fx input trigger", String.Format("Changed fx from {0} to {1}", oldFx, Me.WatchFx.BackingFx))
                End If
            End If
        End Sub

        Public Overrides Sub CancelChanges()
            Me.WatchFx = Me.BackingFxInputTriggerVM.WatchFx
            ' The view model exposes WatchInput as a String, which is converted to Integer here
            ' and then clamped by the setter.
            Me.WatchInput = Me.BackingFxInputTriggerVM.WatchInput
        End Sub

        Public Overrides ReadOnly Property TriggerTypeLabel As String
            Get
                Return "Fx Input Trigger"
            End Get
        End Property
    End Class
End Namespace
