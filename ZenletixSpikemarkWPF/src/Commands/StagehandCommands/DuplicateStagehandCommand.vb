' Duplicates stagehands by handing each one to the show's stagehand collection, which adds a new
' stagehand of the matching kind. The source is either a single Stagehand passed as the command
' parameter or, for any other parameter, every stagehand currently selected in the selection
' manager. SecureExecute carries the "Axis Editor" authorization aspect, and SecureCanExecute
' returns True for every parameter, so this class adds no condition of its own.
Imports Zenletix.SpikemarkCore
Imports Zenletix.SpikemarkWPF.ViewModels
Imports ZENLETIX.Logging
Imports Zenletix.SpikemarkCore.Auth.Aspects
Imports Zenletix.SpikemarkCore.Utils

Namespace Commands.StagehandCommands
Public Class DuplicateStagehandCommand
    Inherits SecuredCommand

    ''' <summary>
    ''' Supplied at construction and read only when no Stagehand arrives as the parameter.
    ''' </summary>
    Private _selectionManager As IStagehandSelectionManager
    Private _Name As String = "Duplicate Stagehand"

    Protected Overrides ReadOnly Property Name As String
        Get
            Return _Name
        End Get
    End Property


    Public Sub New(selectionManager As IStagehandSelectionManager)
        _selectionManager = selectionManager
    End Sub

    Protected Overrides Function SecureCanExecute(parameter As Object) As Boolean
        Return True
    End Function

    <AuthorizationAspect(PermissionName:="Axis Editor")>
    Protected Overrides Sub SecureExecute(parameter As Object)
        ActivityLog.LogInfo(Me, "Execute")

        ' TryCast gives Nothing for a null parameter or any non-Stagehand object, which sends
        ' control to the selection branch below.
        Dim selected = TryCast(parameter, Stagehand)
        Dim toDuplicate As List(Of Stagehand)
        If selected IsNot Nothing Then
            toDuplicate = New List(Of Stagehand)
            toDuplicate.Add(selected)
        Else
            ' ToList takes a snapshot of the selection's backing stagehands, so the loop walks a
            ' fixed list while copies are added to the show; an empty selection gives an empty
            ' list and nothing is added.
            toDuplicate = _selectionManager.SelectedStagehands.Select(Function(vm) vm.BackingStagehand).ToList()
        End If

        ' A group is also a Motor, so it is copied only as a group. A stagehand matching none of
        ' the types is skipped without notice.
        For Each stagehand In toDuplicate

            If TypeOf stagehand Is Motor AndAlso Not TypeOf stagehand Is MotorGroup Then
                Show.Instance.Stagehands.AddNewMotor(CType(stagehand, Motor), False)
            End If
            If TypeOf stagehand Is MotorGroup Then
                Show.Instance.Stagehands.AddNewMotorGroup(CType(stagehand, MotorGroup), False)
            End If
            ' These checks are separate Ifs rather than ElseIf, so a stagehand matching more than
            ' one of the remaining types is added once for each type it matches.
            If TypeOf stagehand Is Fx Then
                Show.Instance.Stagehands.AddNewFx(CType(stagehand, Fx), False)
            End If
            If TypeOf stagehand Is ModbusEffect Then
                Show.Instance.Stagehands.AddNewModbusEffect(CType(stagehand, ModbusEffect), False)
            End If
            If TypeOf stagehand Is Messenger Then
                Show.Instance.Stagehands.AddNewMessenger(CType(stagehand, Messenger), False)
            End If
            If TypeOf stagehand Is OSCStagehand Then
                Show.Instance.Stagehands.AddNewOSCStagehand(CType(stagehand, OSCStagehand), False)
            End If
        Next
    End Sub

    Public Overrides Function ToString() As String
        Return "Duplicate Stagehand Command"
    End Function
End Class
End Namespace
