''' <summary>
''' Three-button dialog whose choice is read from SaveResult after it closes. Each button stores
''' Save, Discard or Cancel and then closes, and closing the window any other way keeps the initial
''' Cancel. DialogResult is never set, so SaveResult carries the choice.
''' </summary>
Public Class SaveandExitDialog

    Public Enum SaveChanges
        Save
        Discard
        Cancel
    End Enum

    Private _result As SaveChanges = SaveChanges.Cancel

    Public ReadOnly Property SaveResult As SaveChanges
        Get
            Return _result
        End Get
    End Property


    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.

    End Sub

    Private Sub btnSave_Click(sender As Object, e As Windows.RoutedEventArgs)
        _result = SaveChanges.Save
        Close()
    End Sub

    Private Sub btnDiscard_Click(sender As Object, e As Windows.RoutedEventArgs)
        _result = SaveChanges.Discard
        Close()
    End Sub

    Private Sub btnCancel_Click(sender As Object, e As Windows.RoutedEventArgs) Handles btnCancel.Click
        _result = SaveChanges.Cancel
        Close()
    End Sub
End Class
