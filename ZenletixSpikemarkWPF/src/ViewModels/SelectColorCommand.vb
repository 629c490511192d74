' Command that sets the picker's selected color from a brush passed as the command parameter,
' typically from a swatch binding; it is always enabled.
Imports System.Windows.Media
Imports Zenletix.SpikemarkWPF.Commands

Namespace ViewModels
    Public Class SelectColorCommand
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
            ' Any parameter that is not a SolidColorBrush, including Nothing or a gradient brush,
            ' is ignored. Only the brush's Color is copied, not its Opacity.
            Dim brush As SolidColorBrush = TryCast(param, SolidColorBrush)
            If brush IsNot Nothing Then
                Me._colorPickerVM.SelectedColor = brush.Color
            End If
        End Sub
    End Class
End Namespace
