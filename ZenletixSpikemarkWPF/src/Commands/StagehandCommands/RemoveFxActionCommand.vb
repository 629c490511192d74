' Removes one action from the selected Fx's input actions, where the action itself arrives as the
' command parameter.
Imports Zenletix.SpikemarkCore
Imports Zenletix.SpikemarkCore.FxActions
Imports Zenletix.SpikemarkWPF.ViewModels
Imports ZENLETIX.Logging

Namespace Commands.StagehandCommands
Public Class RemoveFxActionCommand
    Inherits BaseFxCommand

    Public Sub New(selectionManager As IStagehandSelectionManager)
        MyBase.New(selectionManager)
    End Sub

    ''' <summary>
    ''' True only when the base check passes and the parameter is a non-null IFXAction, which guards
    ''' the cast in Execute.
    ''' </summary>
    Public Overrides Function CanExecute(parameter As Object) As Boolean
        If Not MyBase.CanExecute(parameter) Then
            Return False
        End If

        If parameter Is Nothing Then
            Return False
        End If

        If TypeOf (parameter) Is IFXAction Then
            Return True
        End If

        Return False
    End Function

    Public Overrides Sub Execute(param As Object)
        ActivityLog.LogInfo("Remove Fx Action Command", "Execute")
        ' CType throws InvalidCastException for any other object if Execute is called without
        ' checking CanExecute first.
        Dim action As IFXAction = CType(param, IFXAction)
        Me.SelectedFx.RemoveInputAction(action)
    End Sub
End Class
End Namespace
