Imports System.Collections.ObjectModel
Imports Zenletix.SpikemarkCore
Imports Zenletix.SpikemarkCore.Auth.Aspects
Imports Zenletix.SpikemarkCore.Persistence.V2.Models
Imports Zenletix.SpikemarkWPF.Models
Imports Zenletix.SpikemarkWPF.ViewModels.Stagehands
Imports Zenletix.DataStructures

Namespace ViewModels
    Partial Public Class SelectedStagehandsViewModel
        Inherits BaseViewModel

        Public Const VARIES_TEXT As String = "(varies)"
        Private Const MANUAL_SPEED_UPDATE_INTERVAL As Integer = 100
        Private Const IDK_GUY As String = "¯\_(ツ)_/¯"

        Private _speedWatchdogTimer As Threading.Timer
        Private _movingOnManual As Boolean = False
        Private _manualSpeed As Integer = 128
        Private _cueLst As MovementCollection
        Private _oldCue As OldCue
        Private _selectionManager As IStagehandSelectionManager

        Private _commonSpikes As List(Of AggregateSpike) = New List(Of AggregateSpike)

        Private _CommonTags As New DataStructures.UniqueObservableList(Of Tag(Of StagehandVM))

        Public Sub New(selectionManager As IStagehandSelectionManager)
            MyBase.New(False)
            _cueLst = New MovementCollection()
            _selectionManager = selectionManager
            AddHandler _selectionManager.SelectedStagehands.CollectionChanged, AddressOf HandleSelectedStagehandsCollectionChanged
        End Sub

        Public ReadOnly Property SelectedStagehands As ObservableCollection(Of StagehandVM)
            Get
                Return _selectionManager.SelectedStagehands
            End Get
        End Property

        Public Property Name As String
            Get
                If SelectedStagehands.Any = False Then
                    Return ""
                End If
                Dim value As String = SelectedStagehands.First.Name
                If SelectedStagehands.All(Function(x) x.Name = value) Then
                    Return value
                Else
                    Return VARIES_TEXT
                End If
            End Get
            <AuthorizationAspect(PermissionName:="Stagehand Name")> Set(ByVal value As String)
                If SelectedStagehands.Count <> 0 Then
                    For Each stagehand In SelectedStagehands
                        stagehand.Name = value
                    Next
                    NotifyPropertyChanged("Name")
                End If
            End Set
        End Property

        ''' <summary>
        ''' Tri-state: True or False when every selected item agrees, Nothing when they are mixed.
        ''' An empty selection reads as False.
        ''' </summary>
        Public Property Active As Boolean?
            Get
                If SelectedStagehands.Any = False Then
                    Return False
                End If
                If SelectedStagehands.All(Function(vm) vm.BackingStagehand.Active = True) Then
                    Return True
                ElseIf SelectedStagehands.All(Function(vm) vm.BackingStagehand.Active = False) Then
                    Return False
                Else
                    Return Nothing
                End If
            End Get
            <AuthorizationAspect(PermissionName:="Stagehand Active")> Set(ByVal value As Boolean?)
                If SelectedStagehands.Count <> 0 Then
                    For Each stagehand In SelectedStagehands
                        stagehand.BackingStagehand.Active = value.Value
                    Next
                    NotifyPropertyChanged("Active")
                End If
            End Set
        End Property


        Public ReadOnly Property ConnectionStatus As String
            Get
                If SelectedStagehands.Count = 0 Then
                    Return ""
                ElseIf SelectedStagehands.Count = 1 Then
                    ' A single item can never differ from itself, so its status is converted
                    ' directly.
                    Return ConnectionStateToString(SelectedStagehands.First.BackingStagehand.Connection.Status)
                Else
                    Dim status = SelectedStagehands.First.BackingStagehand.Connection.Status
                    If SelectedStagehands.Any(Function(s) s.BackingStagehand.Connection.Status <> status) Then
                        Return VARIES_TEXT
                    Else
                        Return ConnectionStateToString(status)
                    End If
                End If
            End Get
        End Property

        ''' <summary>
        ''' Any state not listed here maps to an empty string rather than an error.
        ''' </summary>
        Private Function ConnectionStateToString(state As ConnectionState) As String
            Select Case state
                Case ConnectionState.Connected
                    Return "connected"
                Case ConnectionState.Connecting
                    Return "connecting"
                Case ConnectionState.Disconnected
                    Return "disconnected"
                Case ConnectionState.Errors
                    Return "errors"
                Case Else
                    Return ""
            End Select
        End Function

        Public Property IPAddress As String
            Get
                Dim addys As List(Of IConnection) = SelectedStagehands.[Select](Function(stagehandVm) stagehandVm.BackingStagehand.Connection).ToList()

                Return GetStringValue("Address", GetType(IConnection), addys, addys.Count, "")
            End Get
            <AuthorizationAspect(PermissionName:="IP Address")> Set(ByVal value As String)
                ' Only a selection of exactly one item takes a new address. With any other count
                ' the assignment is ignored and no notification is raised.
                If SelectedStagehands.Count = 1 Then
                    SelectedStagehands.First.BackingStagehand.Connection.Address = value
                    NotifyPropertyChanged("IPAddress")
                End If
            End Set
        End Property

        Public Property AutoRepair As Boolean?
            Get
                Dim values = SelectedStagehands.Select(Function(stagehandVm) stagehandVm.BackingStagehand.Connection).ToList()

                Return GetBooleanValue("IsAutoReconnect", GetType(IConnection), values, values.Count, False)
            End Get
            <AuthorizationAspect(PermissionName:="Auto Reconnect")> Set(ByVal value As Boolean?)
                If SelectedStagehands.Count <> 0 Then
                    For Each stagehand In SelectedStagehands
                        stagehand.BackingStagehand.Connection.IsAutoReconnect = value.Value
                    Next
                    NotifyPropertyChanged("AutoRepair")
                End If
            End Set
        End Property

        Public ReadOnly Property CurrentPosition As String
            Get
                If SelectedStagehands.Count = 0 Then
                    Return Nothing
                End If
                ' Only individual motors count here; selected motor groups add no positions.
                Dim values As List(Of Position) = SelectedStagehands.OfType(Of MotorVM)().Select(Function(motor) motor.BackingMotor.Position).ToList()

                Dim dbl As Double? = GetDoubleValue("Value", GetType(Position), values, values.Count, 0.0, 0.001)


                If dbl.HasValue Then
                    ' Shows one to two decimals with thousands separators, for example 1234.5
                    ' gives "1,234.5" and 1234 gives "1,234.0".
                    Return String.Format("{0:###,###,##0.0#}", dbl)
                Else
                    Return VARIES_TEXT
                End If
            End Get
        End Property
        Public Property MaxFwdPosition As String
            Get
                If SelectedStagehands.Count = 0 Then
                    Return Nothing
                End If
                ' Unlike CurrentPosition, the limit also covers every motor inside each selected
                ' group. A group whose members differ therefore shows the varies marker.
                Dim val1 = SelectedStagehands.OfType(Of MotorVM)().Select(Function(motor) motor.BackingMotor.Position).ToList

                Dim val2 = SelectedStagehands.OfType(Of MotorGroupVM).SelectMany(Function(grp) grp.BackingMotorGroup.Motors, Function(grp, child) child.Position).ToList

                ' Direct motors come first, then group members; a motor that is both selected and
                ' in a selected group appears twice.
                val1.AddRange(val2)

                Dim dbl As Double? = GetDoubleValue("MaxForward", GetType(Position), val1, val1.Count, 0.0, 0.001)


                If dbl.HasValue Then
                    ' Up to two decimals with none forced, so 1234 gives "1,234".
                    Return String.Format("{0:###,###,##0.##}", dbl)
                Else
                    Return VARIES_TEXT
                End If
            End Get
            <AuthorizationAspect(PermissionName:="Max Fwd Position")> Set(ByVal value As String)
                ' Writes reach the same set the getter reads: selected motors plus all members of
                ' selected groups.
                Dim motors = SelectedStagehands.OfType(Of MotorVM).Select(Function(motor) motor.BackingMotor.Position).ToList()
                Dim groups = SelectedStagehands.OfType(Of MotorGroupVM).SelectMany(Function(grp) grp.BackingMotorGroup.Motors, Function(grp, child) child.Position).ToList
                motors.AddRange(groups)
                SetDoubleValue("MaxForward", GetType(Position), motors, motors.Count, value)

                NotifyPropertyChanged("MaxFwdPosition")
                ' SelectedLowestMaxForward depends on the same limits, so it is refreshed too.
                NotifyPropertyChanged("SelectedLowestMaxForward")
            End Set
        End Property

    End Class
End Namespace
