' When the control loads, it moves keyboard focus to the preset name box.
Imports System.Windows.Controls

Namespace Controls.Presets
Public Class PresetEditorControl

    Private Sub Window_Loaded(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        txtPresetName.Focus()
    End Sub

  
End Class


End Namespace
