Namespace GoableCollections


''' <inheritdoc/>
Public Class SequenceExecuteeCollection
    Inherits GoableCollection
    ''' <inheritdoc/>
    Public Sub New()
        ' Accepts sequence steps and any trigger derived from BaseTrigger. Both kinds share one
        ' list, so grouping order decides their placement.
        MyBase.New(GetType(SequenceStep), GetType(Triggers.BaseTrigger))
    End Sub


    ''' <summary>
    ''' Adds a sequence step to the collection.
    ''' </summary>
    ''' <param name="sequenceStep">The sequence step to add.</param>
    Public Sub AddSequenceStep(sequenceStep As SequenceStep)

        MyBase.Add(sequenceStep)

    End Sub

    ''' <summary>
    ''' Adds a sequence Trigger to the collection.
    ''' </summary>
    ''' <param name="trigger">The sequence Trigger to add.</param>
    Public Sub AddTrigger(trigger As Triggers.BaseTrigger)
        ' Subject to the same type, uniqueness and grouping rules as any other Add.
        MyBase.Add(trigger)
    End Sub

End Class
End Namespace
