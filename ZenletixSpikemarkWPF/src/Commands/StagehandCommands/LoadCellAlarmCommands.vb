' Defines two commands built on BaseLoadCellAlarmsCommand. They share its constructor and differ
' only in their display name and in the fixed Boolean each returns from ToggleAlarmsValue: True
' for the turn-on command, False for the turn-off one.
Imports Zenletix.SpikemarkWPF.ViewModels

Namespace Commands.StagehandCommands
Public Class TurnOnLoadCellAlarmsCommand
    Inherits BaseLoadCellAlarmsCommand
    Private _Name As String = "Turn On Load Alarms"

    Public Sub New(selectionManager As IStagehandSelectionManager)
        MyBase.New(selectionManager)
    End Sub

    Protected Overrides ReadOnly Property Name As String
        Get
            Return _Name
        End Get
    End Property

    ''' <summary>
    ''' Always True; this override and the name are the only things separating this command from
    ''' TurnOffLoadCellAlarmsCommand.
    ''' </summary>
    Protected Overrides Function ToggleAlarmsValue() As Boolean
        Return True
    End Function

    Public Overrides Function ToString() As String
        Return "Turn On Load Alarms Command"
    End Function
End Class
Public Class TurnOffLoadCellAlarmsCommand
    Inherits BaseLoadCellAlarmsCommand
    Private _Name As String = "Turn Off Load Alarms"

    Public Sub New(selectionManager As IStagehandSelectionManager)
        MyBase.New(selectionManager)
    End Sub

    Protected Overrides ReadOnly Property Name As String
        Get
            Return _Name
        End Get
    End Property

    ''' <summary>
    ''' Always False, the counterpart of the True returned by TurnOnLoadCellAlarmsCommand.
    ''' </summary>
    Protected Overrides Function ToggleAlarmsValue() As Boolean
        Return False
    End Function

    Public Overrides Function ToString() As String
        Return "Turn Off Load Alarms Command"
    End Function
End Class
End Namespace
