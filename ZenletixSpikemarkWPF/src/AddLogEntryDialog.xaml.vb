' Dialog that collects a text entry. EntryText stays Nothing unless OK is pressed, which copies
' the text and closes the dialog with a true result.
Imports System.Windows
Imports System.Windows.Markup

Public Class AddLogEntryDialog
    Private _text As String

    Public ReadOnly Property EntryText As String
        Get
            Return _text
        End Get
    End Property

    Private Sub btnOk_Click(sender As Object, e As RoutedEventArgs) Handles btnOk.Click
        _text = txtEntry.Text
        Me.DialogResult = True
    End Sub
End Class
