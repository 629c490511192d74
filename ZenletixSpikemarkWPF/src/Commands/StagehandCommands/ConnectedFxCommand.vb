' Base for Fx commands that may only run while the selected stagehand is an Fx with a connected
' connection. On each selection change it moves its PropertyChanged subscription from the previous
' Fx to the new one, then re-evaluates availability. Later connection-state notices from that Fx
' also trigger re-evaluation.
Imports Zenletix.SpikemarkCore
Imports Zenletix.SpikemarkWPF.ViewModels

Namespace Commands.StagehandCommands
    Public MustInherit Class ConnectedFxCommand

        Inherits BaseFxCommand
        ''' <summary>
        ''' Creates a new command object for the given selection-manager.
        ''' </summary>
        ''' <param name="selectionManager">  Selection manager for the application. </param>
        Public Sub New(ByVal selectionManager As IStagehandSelectionManager)
            MyBase.New(selectionManager)
        End Sub

        Protected Overrides Sub SingleStagehandSelectionChanged(ByVal sender As Object, ByVal e As ComponentModel.PropertyChangedEventArgs)
            ' Unhooking first keeps at most one subscription alive, so a previously selected Fx no
            ' longer drives this command.
            If Me.SelectedFx IsNot Nothing Then
                RemoveHandler Me.SelectedFx.PropertyChanged, AddressOf Me.FxPropertyChanged
            End If

            If Me.SelectionManager.SelectedStagehand Is Nothing Then
                Me.SelectedFx = Nothing
            Else
                ' TryCast yields Nothing when the selected stagehand is not an Fx, which leaves
                ' the command disabled.
                Me.SelectedFx = TryCast(Me.SelectionManager.SelectedStagehand.BackingStagehand, Fx)
            End If

            If Me.SelectedFx IsNot Nothing Then
                AddHandler Me.SelectedFx.PropertyChanged, AddressOf Me.FxPropertyChanged
            End If

            ' Raised after SelectedFx is updated so CanExecute sees the new selection.
            Me.RaiseCanExecuteChanged(Me, Nothing)
        End Sub

        Private Sub FxPropertyChanged(ByVal sender As Object, ByVal e As System.ComponentModel.PropertyChangedEventArgs)
            ' Only this property name matters; other Fx property changes are ignored.
            If e.PropertyName = "StagehandConnectionStateChanged" Then
                Me.RaiseCanExecuteChanged(Me, Nothing)
            End If
        End Sub

        Public Overrides Function CanExecute(ByVal parameter As Object) As Boolean

            ' Both conditions are required: an Fx must be selected and its connection status must
            ' be Connected.
            Return Me.SelectedFx IsNot Nothing AndAlso Me.SelectedFx.Connection.Status = ConnectionState.Connected
        End Function

        Public Overrides Function ToString() As String
            Return MyBase.ToString()
        End Function


    End Class
End Namespace
