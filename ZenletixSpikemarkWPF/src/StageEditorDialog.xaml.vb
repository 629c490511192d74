' Edits the shared Show instance directly through data binding, so changes apply as they are made;
' OK only sets a true dialog result, and focusing any text box selects its whole text.
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports Zenletix.SpikemarkCore

Public Class StageEditorDialog
    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()
        ' Add any initialization after the InitializeComponent() call.
        DataContext = SpikemarkCore.Show.Instance

    End Sub
    Private Sub btnOk_Click(sender As Object, e As RoutedEventArgs) Handles btnOk.Click
        DialogResult = True
    End Sub

    Private Sub StageEditorDialog_GotKeyboardFocus(sender As Object, e As KeyboardFocusChangedEventArgs) Handles Me.GotKeyboardFocus
        If TypeOf e.OriginalSource Is TextBox Then
            CType(e.OriginalSource, TextBox).SelectAll()
        End If
    End Sub
End Class
