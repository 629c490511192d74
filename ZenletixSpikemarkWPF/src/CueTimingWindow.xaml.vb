' Edits cue timing through a caller-supplied CueCRUDVM, which is bound as DataContext. Passing
' False for isNotRunOnlyMode disables the whole ParentGrid. OK closes the dialog with DialogResult
' True for a ShowDialog caller.
Option Strict On
Option Explicit On
Option Infer Off


Imports Zenletix.SpikemarkWPF.ViewModels

Public Class CueTimingWindow

    Private _CueVM As CueCRUDVM

    Public ReadOnly Property CueVM As CueCRUDVM
        Get
            Return _CueVM
        End Get
    End Property

    Public Sub New(vm As CueCRUDVM, isNotRunOnlyMode As Boolean)

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        ParentGrid.IsEnabled = isNotRunOnlyMode

        _CueVM = vm
        DataContext = CueVM

    End Sub


    Private Sub btnOk_Click(sender As Object, e As Windows.RoutedEventArgs) Handles BtnOk.Click

        Me.DialogResult = True
        Me.Close()

    End Sub
End Class
