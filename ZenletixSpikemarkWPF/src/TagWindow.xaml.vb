' Edits one tag's name and color, binding the window to the tag and keeping a color picker view
' model seeded with the tag's color. The picker is opened by a command, and its chosen color
' string is copied back to the tag when it flags ShouldUpdate.
Imports System.Windows
Imports Zenletix.SpikemarkWPF.Commands.WorkspaceCommands
Imports Zenletix.SpikemarkWPF.Models
Imports Zenletix.SpikemarkWPF.ViewModels
Imports Zenletix.SpikemarkWPF.ViewModels.Stagehands

Public Class TagWindow
    Const WHITE_VALUE As Integer = &HFFFFFF
    Private _colorPickerVM As ColorPickerVM
    Private _NewTag As Tag(Of StagehandVM)

    Sub New()

        Me.New(New Tag(Of StagehandVM)("My Tag", "#FF8C00FF"))

    End Sub

    Sub New(tag As Tag(Of StagehandVM))
        InitializeComponent()
        Me.NewTag = tag
        DataContext = NewTag
        _colorPickerVM = New ColorPickerVM(NewTag.Color)
        AddHandler _colorPickerVM.PropertyChanged, AddressOf HandleColorPickerVMPropertyChanged
    End Sub

    Private Sub HandleColorPickerVMPropertyChanged(sender As Object, e As System.ComponentModel.PropertyChangedEventArgs)
        ' ShouldUpdate is reset after copying, so each flagged change is applied once, and a
        ' further event for the reset fails this check.
        If (e.PropertyName = "ShouldUpdate" AndAlso _colorPickerVM.ShouldUpdate) Then
            _NewTag.Color = _colorPickerVM.ColorString
            _colorPickerVM.ShouldUpdate = False
        End If
    End Sub

    Property NewTag() As Tag(Of StagehandVM)
        Get
            Return Me._NewTag
        End Get
        Set(ByVal value As Tag(Of StagehandVM))
            Me._NewTag = value
        End Set
    End Property

    Private Sub LaunchPicker_Click(sender As Object, e As RoutedEventArgs)
        ' A new command wraps the same view model on each click.
        Dim lcmd = New LaunchColorPickerCommand(_colorPickerVM)
        If lcmd.CanExecute(Nothing) Then
            lcmd.Execute(Nothing)
        End If
    End Sub

    Private Sub btnOk_Click(sender As Object, e As RoutedEventArgs) Handles btnOk.Click
        DialogResult = True
        Close()
    End Sub

End Class
