''' <summary>
''' Goable sequence with numbered steps and a typed child collection. It can move a step to first,
''' renumber steps, and create new steps and delay, position and state triggers, and it carries a
''' Decimal cue number.
''' </summary>
Public Interface ISequence
    Inherits IGoable

    ReadOnly Property Children As GoableCollections.SequenceExecuteeCollection
    ReadOnly Property CueNumber As Decimal

    Property SequenceNumber As Integer
    Sub MoveToFirstStep(movingStep As SequenceStep)
    Sub RenumberSteps()
    Function AddNewDelayTrigger() As Triggers.DelayTrigger
    Function AddNewPositionTrigger(motor As Motor) As Triggers.PositionTrigger
    Function AddNewSequenceStep() As SequenceStep
    Function AddNewStateTrigger(watchGoable As IGoable) As Triggers.StateTrigger
    Function GetNextSequenceNumber() As Integer
End Interface
