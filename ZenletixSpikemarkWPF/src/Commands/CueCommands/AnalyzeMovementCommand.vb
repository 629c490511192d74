' Opens a drive-statistics window for a motor movement passed as the command parameter. Group
' movements get a GroupDriveStatsLogging window that is given the playback manager interface, and
' any other motor movement gets DriveStatsLogging.
Imports Zenletix.SpikemarkCore.Movements
Imports Zenletix.SpikemarkCore

Namespace Commands.CueCommands

Public Class AnalyzeMovementCommand
    Inherits BaseCommand

    Private ReadOnly _pbManager As IPlaybackManager

    Public Sub New(pbManager As IPlaybackManager)
        _pbManager = pbManager
    End Sub


    Public Overrides Sub Execute(param As Object)
        Dim movement As MotorMovement = TryCast(param, MotorMovement)

        If movement IsNot Nothing Then
            If TypeOf movement Is GroupMovement Then
                Dim win As GroupDriveStatsLogging = New GroupDriveStatsLogging(_pbManager, DirectCast(movement, GroupMovement))
                win.Show()
            Else
                ' DirectCast requires the injected manager to be the concrete PlaybackManager. Any
                ' other IPlaybackManager implementation throws InvalidCastException here.
                Dim win As DriveStatsLogging = New DriveStatsLogging(movement, DirectCast(_pbManager, PlaybackManager))
                win.Show()
            End If
        End If
    End Sub
    Public Overrides Function CanExecute(parameter As Object) As Boolean
        Return TypeOf parameter Is MotorMovement

    End Function
End Class
End Namespace
