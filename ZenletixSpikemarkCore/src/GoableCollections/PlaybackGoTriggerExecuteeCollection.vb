Namespace GoableCollections


''' <inheritdoc/>
Public Class PlaybackGoTriggerExecuteeCollection
    Inherits GoableCollection

    ''' <inheritdoc/>
    Public Sub New()
        ' Accepts sequences and any trigger derived from BaseTrigger, not only playback go
        ' triggers.
        MyBase.New(GetType(Sequence), GetType(Triggers.BaseTrigger))
    End Sub

    ''' <summary>
    ''' Adds a sequence to the collection.
    ''' </summary>
    ''' <param name="sequence">The sequence to add.</param>
    Public Sub AddSequence(sequence As Sequence)

        MyBase.Add(sequence)

    End Sub


End Class
End Namespace
