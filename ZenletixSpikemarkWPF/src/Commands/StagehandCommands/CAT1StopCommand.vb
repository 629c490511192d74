' Stops every stagehand in the supplied list. It uses a CAT1 stop where the hardware reports CAT1
' deceleration support and a soft stop otherwise.
Imports Zenletix.SpikemarkCore

Namespace Commands.StagehandCommands
''' <summary>
''' Issues a soft-stop to all stagehands
''' </summary>
Public Class CAT1StopCommand
    Inherits BaseCommand

    Private _stagehandProvider As IList(Of Stagehand)

    Public Sub New(ByVal provider As IList(Of Stagehand))
        _stagehandProvider = provider
    End Sub

    Public Overrides Function CanExecute(ByVal parameter As Object) As Boolean
        Return True
    End Function

    Public Overrides Sub Execute(ByVal param As Object)
        ' ToList iterates over a snapshot, so changes to the provider list while stops are issued
        ' do not disturb the loop.
        For Each stagehand In _stagehandProvider.ToList
            If stagehand.HardwareInfo.SupportsCAT1Deceleration Then
                stagehand.CAT1Stop()
            Else
                stagehand.SoftStop()
            End If

        Next
    End Sub

    Public Overrides Function ToString() As String
        Return "CAT1 Stop Command"
    End Function

End Class
End Namespace
