' Shows a drive's fault history next to a tally of faults by type, and filters the list when a
' tally row is clicked. The constructor takes the fault history from the motor's drive and uses it
' for both Faults and DisplayFaults. It then builds FaultsStats with an "All Faults" row first,
' followed by one row per distinct Fault value. Faults stays unfiltered and is the source of every
' filter. Changes to DisplayFaults raise PropertyChanged so that the bound list refreshes.
Imports Zenletix.SpikemarkCore
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls

Public Class HistoryFaultsDialog
    Inherits Window
    Implements INotifyPropertyChanged

    Public Sub New(m As Motor)
        InitializeComponent()
        _motor = m
        Faults = m.Drive.FaultHistory
        DisplayFaults = m.Drive.FaultHistory
        lstFaults.DataContext = Me
        lstFaultsStats.DataContext = Me
        FaultsStats = New List(Of FaultCounts)
        FaultsStats.Add(New FaultCounts("All Faults", Faults.Count))
        ' Grouping by an anonymous type whose only member is Key Fault makes groups equal by Fault
        ' value. For example, faults A, A, B give the rows All Faults 3, A 2, B 1.
        For Each faultGroup In Faults.GroupBy(Function(x) New With {Key x.Fault}).Select(Function(group) New With {.Name = group.Key, .Count = group.Count})
            FaultsStats.Add(New FaultCounts(faultGroup.Name.Fault, faultGroup.Count))
        Next
    End Sub

    Public Property Faults As List(Of DriveFaults)
    Public Property FaultsStats As List(Of FaultCounts)
    Public Property DisplayFaults As List(Of DriveFaults)
        Get
            Return _displayFaults
        End Get
        Set
            _displayFaults = Value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("DisplayFaults"))
        End Set
    End Property
    Private _displayFaults As List(Of DriveFaults)
    Private _motor As Motor

    Private Sub LstFaultsStats_OnPreviewMouseLeftButtonUp(sender As Object, e As Input.MouseButtonEventArgs)
        If (lstFaultsStats.SelectedItem IsNot Nothing) Then
            ' SelectedItem is typed Object, so .Fault is resolved late-bound at run time against a
            ' FaultCounts row.
            Dim selectedFaultType = lstFaultsStats.SelectedItem.Fault
            ' The "All Faults" row restores the full list instead of filtering by a fault name.
            If selectedFaultType.Equals("All Faults") Then
                DisplayFaults = Faults
            Else
                DisplayFaults = Faults.Where(Function(fault) fault.Fault.Equals(selectedFaultType)).ToList
            End If
        End If
    End Sub

    Private Sub UnHideEverything(sender As Object, e As RoutedEventArgs)
    End Sub

    Private Sub hideMenuClick(sender As Object, e As RoutedEventArgs)
    End Sub

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    Public Class FaultCounts
        Public Property Fault As String
        Public Property Count As Integer

        ''' <summary>
        ''' This overload starts the count at 1. Add and Remove then step it by one.
        ''' </summary>
        Public Sub New(f As String)
            Fault = f
            Count = 1
        End Sub
        Public Sub New(f As String, c As Integer)
            Fault = f
            Count = c
        End Sub

        Public Sub Add()
            Count += 1
        End Sub

        Public Sub Remove()
            Count -= 1
        End Sub
    End Class
End Class
