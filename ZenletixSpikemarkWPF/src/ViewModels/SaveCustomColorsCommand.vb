' Always-enabled command that ignores its parameter and hands the save of custom colors to the
' bound ColorPickerVM.
Imports Zenletix.SpikemarkWPF.Commands

Namespace ViewModels
    Public Class SaveCustomColorsCommand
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
            Me._colorPickerVM.SaveCustomColors()
        End Sub
    End Class
End Namespace
