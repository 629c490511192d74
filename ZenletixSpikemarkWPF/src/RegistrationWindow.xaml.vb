' Registration window bound to a SerialNumber supplied by the caller, with text fields editing it
' through data binding. Register closes only when IsValid is true; otherwise it warns and stays
' open. Demo closes without checking.
Imports System.Windows
Imports System.Windows.Controls

Public Class RegistrationWindow

  Public Sub New(ByVal serial As SerialNumber)

    ' This call is required by the designer.
    InitializeComponent()

    ' Add any initialization after the InitializeComponent() call.
    _serial = serial
    DataContext = _serial
  End Sub

  Private _serial As SerialNumber

  Public ReadOnly Property Serial() As SerialNumber
    Get
      Return _serial
    End Get

  End Property

  Private Sub btnRegister_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles btnRegister.Click
    If _serial.IsValid Then
      MessageBox.Show("Thanks for registering!", "Thank you")
      Close()
    Else
      MessageBox.Show("Invalid User Name & Password combination", "Invalid Registration", MessageBoxButton.OK, MessageBoxImage.Exclamation)
    End If

  End Sub

  Private Sub btnDemo_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles btnDemo.Click
    Close()
  End Sub

  Private Sub txt_GotFocus(ByVal sender As Object, ByVal e As RoutedEventArgs)
    Dim txt As TextBox

    ' Shared focus handler; selecting all text lets a typed entry replace the old value.
    txt = DirectCast(sender, TextBox)
    txt.SelectAll()

  End Sub

End Class
