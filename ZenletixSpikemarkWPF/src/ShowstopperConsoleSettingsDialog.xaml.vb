' Settings dialog for the console manager view model, which is set as the DataContext so the XAML
' binds straight to it. Every text change in the e-stop ID box passes the whole current text to
' ValidateNodeID, and the close button just closes the window.
Imports System.Windows
Imports System.Windows.Controls
Imports Zenletix.SpikemarkWPF.ViewModels

Public Class ShowstopperConsoleSettingsDialog

#Region "Fields"

    Private _consoleManager As ConsoleManagerVM

#End Region

#Region "Constructors"

    Public Sub New(consoleManager As ConsoleManagerVM)

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        _consoleManager = consoleManager
        DataContext = _consoleManager
    End Sub

#End Region

#Region "Event Handlers"

    Private Sub BtnClose_OnClick(sender As Object, e As RoutedEventArgs)
        Me.Close()
    End Sub

    Private Sub txtEStopId_TextChanged(sender As Object, e As TextChangedEventArgs)
        Dim eStopIdBox As TextBox = DirectCast(sender, TextBox)
        _consoleManager.ValidateNodeID(eStopIdBox.Text)
    End Sub
#End Region

End Class
