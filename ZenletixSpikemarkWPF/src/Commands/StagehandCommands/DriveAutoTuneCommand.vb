' Command that opens a modal auto-tune window for the observed motor. It is enabled only when that
' motor exists, is connected, reports that it can reset and has a detected drive. Before the
' window opens, the drive's parameters are read.
Imports Zenletix.SpikemarkCore
Imports Zenletix.SpikemarkWPF.ViewModels
Imports Zenletix.SpikemarkCore.Auth.Aspects
Imports System.Windows

Namespace Commands.StagehandCommands

    Public Class DriveAutoTuneCommand : Inherits BaseDriveCommand

        ''' <summary>
        ''' Returned by the Name override.
        ''' </summary>
        Private _Name As String = "Launch Drive Auto Tune"
        Public Sub New(ByVal selectionManager As IStagehandSelectionManager)
            MyBase.New(selectionManager)
        End Sub

        Protected Overrides ReadOnly Property Name As String
            Get
                Return _Name
            End Get
        End Property

        Protected Overrides Function SecureCanExecute(parameter As Object) As Boolean
            Dim canTune As Boolean
            ' The checks run in order and stop at the first failure: a missing motor, a connection
            ' that is not Connected, or hardware that cannot reset each disable the command.
            If Me.MotorObserved Is Nothing Then
                canTune = False
            Else
                If Me.MotorObserved.Connection.Status <> ConnectionState.Connected Then
                    canTune = False
                Else
                    If Not Me.MotorObserved.HardwareInfo.CanReset Then
                        canTune = False
                    Else
                        ' Once the earlier checks pass, the result is whether a drive was
                        ' detected.
                        canTune = Me.MotorObserved.Drive.DriveDetected
                    End If
                End If
            End If
            Return canTune
        End Function

        ''' <summary>
        ''' The aspect attribute names the permission associated with this action.
        ''' </summary>
        <PermissionableMethodAspect(PermissionName:="Launch Drive Auto Tune")>
        Protected Overrides Sub SecureExecute(parameter As Object)
            ' Parameters are read before the window is built.
            Me.MotorObserved.Drive.ReadParameters()
            ZENLETIX.Logging.ActivityLog.LogInfo("Open Drive Window Command", "Execute")
            ' The window is owned by the main window and opens centred over it.
            Dim window As New DriveAutoTuneWindow(Me.MotorObserved) With {
                .Owner = My.Application.MainWindow,
                .WindowStartupLocation = WindowStartupLocation.CenterOwner
            }
            ' ShowDialog blocks until the window is closed.
            window.ShowDialog()
        End Sub

        Public Overrides Function ToString() As String
            Return "Drive Auto Tune Command"
        End Function
    End Class

End Namespace
