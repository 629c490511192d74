Imports System.ComponentModel
Imports System.Windows.Controls
''' <summary>
''' Interaction logic for AreYouSureDialog.xaml
''' </summary>
Public Class AreYouSureDialog
    Public Enum ExitChanges
        Exitt
        Cancel
    End Enum

    ''' <summary>
    ''' Starts at Cancel, so closing by the title bar or Esc reads as Cancel and not Exit.
    ''' </summary>
    Private _result As ExitChanges = ExitChanges.Cancel

    ''' <summary>
    ''' Read after the dialog has closed, because the value changes only when a button closes the
    ''' window.
    ''' </summary>
    Public ReadOnly Property SaveResult As ExitChanges
        Get
            Return _result
        End Get
    End Property

    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.

    End Sub

    Private Sub btnExit_Click(sender As Object, e As Windows.RoutedEventArgs)
        _result = ExitChanges.Exitt
        Close()
    End Sub

    Private Sub btnCancel_Click(sender As Object, e As Windows.RoutedEventArgs) Handles btnCancel.Click
        _result = ExitChanges.Cancel
        Close()
    End Sub
End Class
