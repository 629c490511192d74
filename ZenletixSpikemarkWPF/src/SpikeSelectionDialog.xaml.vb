' Lets the user pick one spike of a motor, and add or remove spikes, in a list bound through the
' motor set as DataContext. New spikes take the motor's current position, header clicks sort the
' list ascending by the clicked column, and focusing a text box in a row selects that row. On OK
' the selected list item becomes SelectedSpike and the dialog closes with a true result.
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports Zenletix.SpikemarkCore
Imports Zenletix.SpikemarkCore.Spikes

Public Class SpikeSelectionDialog
    Private _spike As Spike

    Public Property SelectedSpike As Spike
        Get
            Return _spike
        End Get
        Set(value As Spike)
            If value IsNot _spike Then
                _spike = value
            End If
        End Set
    End Property

    Public Sub New(motor As Motor)

        ' This call is required by the designer.
        InitializeComponent()
        ' Add any initialization after the InitializeComponent() call.
        DataContext = motor
        ' SelectedSpike starts as a new Spike, so it is not Nothing before OK is pressed.
        _spike = New Spike
    End Sub

    Private Sub btnOK_Click(sender As Object, e As RoutedEventArgs) Handles btnOK.Click

        ' If no row is selected, SelectedItem is Nothing and SelectedSpike becomes Nothing.
        SelectedSpike = DirectCast(lstSpikes.SelectedItem, Spike)
        DialogResult = True
        Close()

    End Sub

    Private Sub btnAddSpike_Click(sender As Object, e As RoutedEventArgs) Handles btnAddSpike.Click

        'Adds a new spike to the list
        Dim CurrentMotor As Motor = CType(DataContext, Motor)
        Dim newSpike = New Spike("spike", CurrentMotor.Position.Value)
        CurrentMotor.Spikes.Add(newSpike)

    End Sub

    Private Sub btnRemoveSpike_Click(sender As Object, e As RoutedEventArgs) Handles btnRemoveSpike.Click

        Dim removedSpike As Spike = CType(lstSpikes.SelectedItem, Spike)
        If removedSpike Is Nothing Then Return
        removedSpike.Name = ""
        DirectCast(DataContext, Motor).Spikes.Remove(removedSpike)

    End Sub

    Private Sub lstSpikesHeader_Click(sender As Object, e As RoutedEventArgs)

        If TypeOf e.OriginalSource Is GridViewColumnHeader Then
            Dim headerClicked As GridViewColumnHeader = TryCast(e.OriginalSource, GridViewColumnHeader)
            If headerClicked IsNot Nothing Then
                If headerClicked.Role <> GridViewColumnHeaderRole.Padding Then
                    ' The header text is used as the sort property path, so it must match a Spike
                    ' property name; any earlier sort is cleared first.
                    Dim header As String = CType(headerClicked.Column.Header, String)
                    Dim sortDirection As ListSortDirection
                    lstSpikes.Items.SortDescriptions.Clear()
                    sortDirection = ListSortDirection.Ascending
                    lstSpikes.Items.SortDescriptions.Add(New SortDescription(header, sortDirection))
                End If
            End If
        End If

    End Sub

    Private Sub SpikeSelectionDialog_GotKeyboardFocus(sender As Object, e As KeyboardFocusChangedEventArgs) Handles Me.GotKeyboardFocus

        Dim selectedText As TextBox = TryCast(e.OriginalSource, TextBox)
        If selectedText IsNot Nothing Then
            selectedText.SelectAll()
            ' Selects the row whose item is the text box's DataContext.
            lstSpikes.SelectedItem = selectedText.DataContext
            e.Handled = True
        End If

    End Sub

End Class
