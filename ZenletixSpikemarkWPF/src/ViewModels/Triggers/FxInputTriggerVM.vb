' Shows a core FxInputTrigger in the cue list and resolves its Fx to the matching FxVM in the
' stagehand list. That match is made in the constructor and again whenever the trigger's Fx
' changes. WatchInput is read from the core trigger, and the executor part of the description
' reads like "Fx1 input 2 activates". A change to the core trigger's WatchInput or Fx raises
' notifications for the dependent properties. Editing goes through FxInputTriggerEditorVM.
Imports System.Windows.Controls
Imports System.Windows.Input
Imports Zenletix.SpikemarkCore
Imports Zenletix.SpikemarkCore.Triggers
Imports Zenletix.SpikemarkWPF.ViewModels.Stagehands

Namespace ViewModels.Triggers
    Public Class FxInputTriggerVM : Inherits BaseTriggerVM
        Public Sub New(ByVal inTrigger As FxInputTrigger, ByVal stagehandSource As IList(Of StagehandVM), ByVal pbManager As IPlaybackManager)
            MyBase.New(inTrigger, stagehandSource, pbManager)
            ' The paste command is tied to this instance and typed to FxInputTriggerVM.
            Me.PasteCmd = New Commands.CueCommands.PasteSameGoableCommand(Of FxInputTriggerVM)(Me)
            _BackingFxInputTrigger = inTrigger

            If Me.BackingFxInputTrigger.Fx IsNot Nothing AndAlso MyBase.StagehandVMSource IsNot Nothing Then
                ' The match is by reference on BackingStagehand. No match, or a match that is not
                ' an FxVM, leaves WatchFx as Nothing.
                Me.WatchFx = TryCast(stagehandSource.FirstOrDefault(Function(m) m.BackingStagehand Is Me.BackingFxInputTrigger.Fx), FxVM)
            End If
        End Sub

        Public ReadOnly Property BackingFxInputTrigger As FxInputTrigger

        Public Overrides Property PasteCmd As ICommand

        Private _watchFx As FxVM
        Public Property WatchFx As FxVM
            Get
                Return Me._watchFx
            End Get
            Protected Set(value As FxVM)
                ' Unlike the editor's setter, this raises a notification even when the value is
                ' unchanged.
                Me._watchFx = value
                Me.NotifyPropertyChanged(NameOf(WatchFx))
            End Set
        End Property

        ''' <summary>
        ''' The getter reads the core trigger each time; the setter discards assigned values, so
        ''' edits reach the trigger through the editor's SaveChanges.
        ''' </summary>
        Public Property WatchInput As String
            Get
                Return Me.BackingFxInputTrigger.WatchInput
            End Get
            Set(value As String)
            End Set
        End Property

        Public Overrides ReadOnly Property ExecutorDescription As String
            Get
                If Me.WatchFx Is Nothing Then
                    ' This placeholder is used while no fx has been resolved, for example when the
                    ' trigger has no Fx or the stagehand list is Nothing.
                    Return "- input - "
                Else
                    ' With Name "Fx1" and input "2", the full Description becomes "Fx1 input 2
                    ' activates and then triggers Step #5".
                    Return String.Format("{0} input {1} activates", Me.WatchFx.Name, Me.WatchInput)
                End If

            End Get
        End Property

        Public Overrides Function GetEditorVM() As BaseGoableEditorVM
            Return New FxInputTriggerEditorVM(Me)
        End Function

        Protected Overrides Sub HandleTriggerPropertyChanged(ByVal sender As Object, ByVal e As System.ComponentModel.PropertyChangedEventArgs)
            ' An input change refreshes both WatchInput and the executor part of the description.
            If e.PropertyName = NameOf(BackingFxInputTrigger.WatchInput) Then
                NotifyPropertyChanged(NameOf(WatchInput))
            End If
            If e.PropertyName = NameOf(BackingFxInputTrigger.WatchInput) Then
                NotifyPropertyChanged(NameOf(ExecutorDescription))
            End If
            ' An Fx change looks the FxVM up again in the stagehand list; with no stagehand list,
            ' WatchFx keeps its old value.
            If e.PropertyName = NameOf(BackingFxInputTrigger.Fx) And MyBase.StagehandVMSource IsNot Nothing Then
                Me.WatchFx = TryCast(MyBase.StagehandVMSource.FirstOrDefault(Function(m) m.BackingStagehand Is Me.BackingFxInputTrigger.Fx), FxVM)
                NotifyPropertyChanged(NameOf(ExecutorDescription))
                NotifyPropertyChanged(NameOf(WatchFx))
            End If
        End Sub

        Public Overrides Function ToString() As String
            ' Builds on ExecutorDescription, so it shows the placeholder text when no fx has been
            ' resolved.
            Return String.Format("Fx Input Trigger for {0} viewmodel", ExecutorDescription)
        End Function
    End Class
End Namespace
