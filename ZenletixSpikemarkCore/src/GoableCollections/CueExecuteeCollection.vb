Namespace GoableCollections


''' <inheritdoc/>
Public Class CueExecuteeCollection
    Inherits GoableCollection

    ''' <inheritdoc/>
    Public Sub New()
        ' Accepts only PlaybackGoTrigger and types derived from it, since allowed types match by
        ' assignability.
        MyBase.New(GetType(Triggers.PlaybackGoTrigger))
    End Sub

    ''' <summary>
    ''' Adds a playback go trigger to the collection.
    ''' </summary>
    ''' <param name="playbackGoTrigger">The playback go trigger to add.</param>
    Public Sub AddPlaybackGoTrigger(playbackGoTrigger As Triggers.PlaybackGoTrigger)
        Me.Add(playbackGoTrigger)
    End Sub

End Class
End Namespace
