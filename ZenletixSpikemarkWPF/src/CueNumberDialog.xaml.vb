' Shows a modal editor for one cue held in a CueCRUDVM. The view model becomes the DataContext, OK
' saves through UpdateCue, Delete removes through DeleteCue, and any TextBox selects all its text
' on focus.
Imports System.Windows
Imports System.Windows.Controls
Imports Zenletix.SpikemarkWPF.ViewModels

Public Class CueNumberDialog

    Private _CueVM As CueCRUDVM
    Public Sub New(ByVal vm As CueCRUDVM)

        ' This call is required by the designer.
        InitializeComponent()

        _CueVM = vm
        Me.DataContext = CueVM
        TxtCueNumber.Focus()
        ' Add any initialization after the InitializeComponent() call.
    End Sub
    Public ReadOnly Property CueVM As CueCRUDVM
        Get
            Return _CueVM
        End Get
    End Property
    Private Sub LaunchPicker_Click(sender As Object, e As RoutedEventArgs)
    End Sub

    ''' <summary>
    ''' The caller sees True after OK and False after Delete, so it can tell a saved cue from a
    ''' deleted one.
    ''' </summary>
    Private Sub btnOk_Click(sender As Object, e As RoutedEventArgs) Handles BtnOk.Click

        Me.DialogResult = True
        CueVM.UpdateCue()

        Me.Close()
    End Sub

    Private Sub btnDelete_Click(sender As Object, e As RoutedEventArgs) Handles BtnDelete.Click
        'user has opted to delete from inside the dialog
        Me.DialogResult = False
        CueVM.DeleteCue()

        Me.Close()
    End Sub

    ''' <summary>
    ''' Handled at window level, so any TextBox gaining focus selects all its text and typing
    ''' replaces the old value.
    ''' </summary>
    Private Sub CueNumberDialog_GotKeyboardFocus(sender As Object, e As Input.KeyboardFocusChangedEventArgs) Handles Me.GotKeyboardFocus
        If TypeOf e.OriginalSource Is TextBox Then
            Dim txtBox As TextBox = CType(e.OriginalSource, TextBox)
            txtBox.SelectAll()
        End If
    End Sub

End Class
