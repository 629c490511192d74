' Jog handler for an empty selection: it shows a prompt, holds an EmptyJogManager, and starts and
' ends no jog. It sets JogEnabled to False after the MotorsJogVM constructor has set it True.
Imports Zenletix.SpikemarkCore
Imports Zenletix.SpikemarkCore.Jogging

Namespace ViewModels.ManualJog
Partial Public Class EmptyMotorsJogVM
    Inherits MotorsJogVM

    Public Sub New()
        Message = "Select something to jog"
        JogEnabled = False
        JogManager = New EmptyJogManager()
    End Sub

    Public Overrides Sub StartJog()

    End Sub

    Public Overrides Sub EndJog()

    End Sub

    ''' <summary>
    ''' Claims only empty selections; anything else passes down the responder chain, or yields
    ''' Nothing when there is none.
    ''' </summary>
    Public Overrides Function HandleJog(sender As Object, previousHandler As ManualJogVM, stagehandsToJog As IdentityStagehandList) As ManualJogVM
        If stagehandsToJog.IsEmpty Then
            JogManager = New EmptyJogManager()
            Return Me
        Else
            If NextResponder IsNot Nothing Then
                Return NextResponder.HandleJog(sender, previousHandler, stagehandsToJog)
            Else
                Return Nothing
            End If
        End If
    End Function
End Class
End Namespace
