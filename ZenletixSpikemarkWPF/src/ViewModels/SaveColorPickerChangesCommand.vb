' Confirms a color picker session: the command is always enabled, marks the bound ColorPickerVM so
' its choice is applied, and then closes the picker windows. The command parameter is ignored.
Imports System.Windows
Imports Zenletix.SpikemarkWPF.Commands

Namespace ViewModels
    Public Class SaveColorPickerChangesCommand
        Inherits BaseCommand

        Private ReadOnly _colorPickerVM As ColorPickerVM

        Public Sub New(colorPickerVM As ColorPickerVM)
            MyBase.New()
            Me._colorPickerVM = colorPickerVM
        End Sub

        Public Overrides Function CanExecute(ByVal parameter As Object) As Boolean
            Return True
        End Function

        Public Overrides Sub Execute(ByVal param As Object)
            ' The flag is set before any window closes, so it is already True when close handling
            ' runs.
            Me._colorPickerVM.ShouldUpdate = True
            Me.CloseOpenColorPicker()
        End Sub

        ''' <summary>
        ''' Closes every open ZENLETIXColorPicker window, not only the one bound to this view model.
        ''' </summary>
        Private Sub CloseOpenColorPicker()
            For Each openWindow As Window In Application.Current.Windows
                ' Windows of other types are left open.
                If TypeOf openWindow Is ZENLETIXColorPicker Then
                    openWindow.Close()
                End If
            Next
        End Sub
    End Class
End Namespace
