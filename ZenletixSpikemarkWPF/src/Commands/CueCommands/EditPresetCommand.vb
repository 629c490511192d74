' Opens the preset dialog on an existing preset. The command is enabled outside run-only mode
' whenever the parameter is a Preset.
Imports System.Windows.Input
Imports Zenletix.SpikemarkCore


Namespace Commands.CueCommands
Public Class EditPresetCommand : Implements ICommand

#Region "ICommand implementation"
    Public Function CanExecute(ByVal parameter As Object) As Boolean Implements ICommand.CanExecute
        If Show.Instance.RunOnlyMode Then Return False

        If Not TypeOf parameter Is Preset Then Return False

        Return True
    End Function

    Public Sub Execute(ByVal parameter As Object) Implements ICommand.Execute
        Dim pst As Preset = CType(parameter, Preset)

        Dim cpDialog As New CreatePresetDialog(pst)

        ' ShowDialog is modal, so Execute returns only once the user closes the dialog.
        cpDialog.ShowDialog()
    End Sub

    ''' <summary>
    ''' Handlers are handed to CommandManager.RequerySuggested, so WPF re-queries CanExecute on its
    ''' own triggers such as input or focus changes. Raising the event calls
    ''' InvalidateRequerySuggested instead of calling the handlers directly.
    ''' </summary>
    Public Custom Event CanExecuteChanged As EventHandler Implements ICommand.CanExecuteChanged
        AddHandler(ByVal value As EventHandler)
            AddHandler CommandManager.RequerySuggested, value
        End AddHandler
        RemoveHandler(ByVal value As EventHandler)
            RemoveHandler CommandManager.RequerySuggested, value
        End RemoveHandler
        RaiseEvent(ByVal sender As Object, ByVal e As EventArgs)
            CommandManager.InvalidateRequerySuggested()
        End RaiseEvent
    End Event
#End Region

    Public Overrides Function ToString() As String
        Return "Edit Preset Command"
    End Function
End Class
End Namespace
