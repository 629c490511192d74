Imports System.ComponentModel
Imports System.Runtime.CompilerServices
Imports System.Text
Imports System.Windows
Imports System.Windows.Controls
Imports Zenletix.SpikemarkCore
Imports Zenletix.SpikemarkWPF.ViewModels.Stagehands

''' <summary>
''' Lets the user add the motors passed in to an existing or a newly created motor group.
''' </summary>
Public Class GroupMotionDialog
    Implements INotifyPropertyChanged

    Public Property MotorGroupItems() As List(Of MotorGroup)
        Set(ByVal value As List(Of MotorGroup))
            _items = value
            NotifyPropertyChanged("MotorGroupItems")
        End Set
        Get
            Return _items
        End Get
    End Property

    Private _items As List(Of MotorGroup)

    Private _motors As List(Of Stagehand)

    Public Sub New(ByVal stagehandVMs As IList(Of StagehandVM))

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        Me.DataContext = SpikemarkCore.Show.Instance

        ' Setting DataContext
        lstMotorGroups.DataContext = Me

        ' Don't want to add actual stagehands to the selected objects list,
        ' as the list might be different after this dialog closes!
        _motors = stagehandVMs.Select(Function(stagehandVM) stagehandVM.BackingStagehand).ToList()

        ' Only want the groups in the list
        MotorGroupItems = New List(Of MotorGroup)
        For Each sh As Stagehand In SpikemarkCore.Show.Instance.Stagehands
            If TypeOf sh Is MotorGroup Then MotorGroupItems.Add(TryCast(sh, MotorGroup))
        Next
        ' List(Of T) raises no change event on Add, so a new list is assigned to raise
        ' PropertyChanged and refresh the ListView binding.
        MotorGroupItems = MotorGroupItems.ToList()

    End Sub

    Private Sub BtnAddGroup_OnClick(ByVal sender As Object, ByVal e As RoutedEventArgs)

        Dim group As MotorGroup = SpikemarkCore.Show.Instance.Stagehands.AddNewMotorGroup(True)
        MotorGroupItems.Add(group)
        ' A new list again, so the new group appears in the ListView.
        MotorGroupItems = MotorGroupItems.ToList()

    End Sub

    Public Sub NotifyPropertyChanged(ByVal propName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
    End Sub

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    Private Sub BtnCancel_OnClick(ByVal sender As Object, ByVal e As RoutedEventArgs)

        Me.Close()

    End Sub

    Private Sub BtnOK_OnClick(sender As Object, e As RoutedEventArgs)

        Dim group = CType(lstMotorGroups.SelectedItem, MotorGroup)
        If group Is Nothing Then Return

        Dim sb As New StringBuilder()
        sb.Append("The following motors have incompatible hardware for groups: ")

        ' Set once any motor is rejected, which decides whether the warning is shown.
        Dim anyRejected As Boolean = False

        ' Loop through the selected motors, add them to the selected group, if not then return warning
        For Each sh As Stagehand In _motors

            ' Stagehands that are not a Motor are passed over and are not listed in the warning.
            Dim motor As Motor = TryCast(sh, Motor)
            If motor IsNot Nothing Then

                ' Check to make sure all actuators have compatible drives
                If group.MotorCanBeAdded(motor) = False Then
                    ' Each name is followed by a space, e.g. "...for groups: M1 M2 ".
                    sb.Append(String.Format("{0} ", motor.Name))
                    anyRejected = True
                Else
                    ' Motors that pass are added at once, so a later rejection does not undo
                    ' earlier additions.
                    group.AddMotorFromShowToGroup(motor)
                End If

            End If

        Next

        ' Any time a motor isn't useable, notify the user
        If anyRejected Then
            MessageBox.Show(sb.ToString(), "Motors Skipped", MessageBoxButton.OK, MessageBoxImage.Error, MessageBoxResult.OK)
        End If

        ' The dialog closes even when some motors were skipped.
        Me.Close()

    End Sub

End Class
