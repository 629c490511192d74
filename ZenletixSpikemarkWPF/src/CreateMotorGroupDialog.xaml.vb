Option Strict On
Option Explicit On
Option Infer Off

Imports System.Windows
Imports System.Windows.Controls

''' <summary>
''' Interaction logic for CreateMotorGroupDialog.xaml
''' </summary>
Partial Public Class CreateMotorGroupDialog

    Public Sub New()
        ' This call is required by the designer.
        InitializeComponent()
        ' Add any initialization after the InitializeComponent() call.
    End Sub

    Private Sub CreateButton_Click(sender As Object, e As RoutedEventArgs)
        ' Only this button makes ShowDialog return True; closing any other way returns False.
        Me.DialogResult = True
        Me.Close()
    End Sub
End Class
