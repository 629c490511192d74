' Declares the main window's view model, which has no members.
Imports System.Windows

Namespace ViewModels
Public Class MainWindowViewModel
End Class
End Namespace
