' Modal picker that lists the show's cues, narrows them through a search box, and hands the chosen
' cue back through Cue once OK sets DialogResult. The shared IsOpen flag is set on Loaded and
' cleared on Closed, so other code can check whether this dialog is showing.
Imports Zenletix.SpikemarkCore
Imports System.Windows
Imports System.Windows.Controls

Public Class JumpToCueDialog
    Inherits Window

    Public Sub New()
        InitializeComponent()

    End Sub

    Private Shared _instance As JumpToCueDialog
    Private Shared _isOpen As Boolean = False

    Public Shared Property IsOpen As Boolean
        Get
            Return _isOpen
        End Get
        Private Set(value As Boolean)
            _isOpen = value
        End Set
    End Property

    Public ReadOnly Property Cue As Cue
        Get
            Return _selected
        End Get
    End Property
    Private _selected As Cue

    Private Sub JumpToCueDialog_Closed(sender As Object, e As EventArgs) Handles Me.Closed
        IsOpen = False
    End Sub

    Private Sub JumpToCueDialog_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        IsOpen = True
        ' Selecting the first cue and focusing the list lets the user confirm with the keyboard
        ' straight away.
        lstCues.ItemsSource = SpikemarkCore.Show.Instance.Cues
        lstCues.SelectedIndex = 0
        lstCues.Focus()
    End Sub

    Private Sub btnOk_Click(sender As Object, e As RoutedEventArgs) Handles btnOk.Click
        ' Cue stays Nothing unless OK is clicked.
        _selected = lstCues.SelectedItem
        DialogResult = True
    End Sub

    Private Sub txtSearch_TextChanged(sender As Object, e As TextChangedEventArgs)
        Dim cueList = SpikemarkCore.Show.Instance.Cues
        ' An empty search restores the full list in its original order. Otherwise a cue matches if
        ' its number text contains the input, or its description contains it ignoring case.
        ' Matches are sorted by cue number, so "1" matches cues 1, 10 and 21.
        If String.IsNullOrEmpty(txtSearch.Text) Then
            'Clear it out
            lstCues.ItemsSource = cueList
        Else
            'Attempt a search
            Dim results = cueList.Where(Function(c) c.CueNumber.ToString.Contains(txtSearch.Text) Or c.Description.ToLower.Contains(txtSearch.Text.ToLower)).OrderBy(Function(c) c.CueNumber).Select(Function(c) c)
            lstCues.ItemsSource = results.ToList
            ' This selects the first match, or nothing when no cue matches.
            lstCues.SelectedItem = results.FirstOrDefault
        End If
    End Sub
End Class
