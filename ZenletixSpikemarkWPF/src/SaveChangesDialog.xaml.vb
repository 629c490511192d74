Imports System.Windows
Imports System.Windows.Controls

Public Class SaveChangesDialog

    Public Enum SaveChanges
        Save
        Discard
        Cancel
    End Enum

    ''' <summary>
    ''' Defaults to Cancel, so closing the window other than through the three buttons reports
    ''' Cancel to the caller.
    ''' </summary>
    Private _result As SaveChanges = SaveChanges.Cancel

    ''' <summary>
    ''' The caller reads this after the dialog closes; each button handler sets it and then closes
    ''' the window.
    ''' </summary>
    Public ReadOnly Property SaveResult As SaveChanges
        Get
            Return _result
        End Get
    End Property

    Public Sub New()
        InitializeComponent()
    End Sub

    Private Sub btnSave_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        _result = SaveChanges.Save
        Close()
    End Sub

    Private Sub btnDiscard_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        _result = SaveChanges.Discard
        Close()
    End Sub

    Private Sub btnCancel_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnCancel.Click
        _result = SaveChanges.Cancel
        Close()
    End Sub
End Class
