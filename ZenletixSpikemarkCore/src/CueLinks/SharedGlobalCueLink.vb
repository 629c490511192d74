' Holds one lazily created link whose AllLinksEnabled changes the other link types subscribe to,
' so toggling the flag through Instance reaches every such link.
Namespace CueLinks
    Public Class SharedGlobalCueLink
        Inherits BaseCueLink

        Private Shared _cueLink As CompletionCueLink

        Public Sub New()
        End Sub
        ''' <summary>
        ''' The instance is a CompletionCueLink built with no cues, not a SharedGlobalCueLink.
        ''' </summary>
        Public Shared ReadOnly Property Instance As BaseCueLink
            Get
                If _cueLink Is Nothing Then
                    _cueLink = New CompletionCueLink
                End If
                Return _cueLink
            End Get
        End Property

        Public Overrides Sub Deactivate()
        End Sub

    End Class

End Namespace
