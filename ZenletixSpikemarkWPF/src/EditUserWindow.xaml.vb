''' <summary>
''' Declares the window class, which has no members of its own.
''' </summary>
Public Class EditUserWindow

End Class
