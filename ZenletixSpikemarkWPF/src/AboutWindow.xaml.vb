' About box that shows the application's version info and lets the user close it or open a local
' open-source notices file.
Imports System.IO
Imports System.Windows
Imports System.Windows.Markup

Public Class AboutWindow

    Private Sub Button1_Click(sender As Object, e As RoutedEventArgs) Handles Button1.Click
        Close()
    End Sub

    Private Sub AboutWindow_Loaded(sender As Object, e As RoutedEventArgs) Handles MyBase.Loaded
        txtVersion.DataContext = My.Application.Info
    End Sub

    Private Sub ShowOpenSourceInfo_Click(sender As Object, e As RoutedEventArgs)
        Try
            ' This opens the relative file with its default shell handler. Any failure shows an
            ' error box instead of being thrown.
            System.Diagnostics.Process.Start("OpenSource.html")
        Catch ex As Exception
            MessageBox.Show("The file could not be opened", "Help Error", MessageBoxButton.OK, MessageBoxImage.Error)
        End Try

    End Sub
End Class
