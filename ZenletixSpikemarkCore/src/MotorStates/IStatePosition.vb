Namespace MotorStates
    Public Interface IStatePosition

        ''' <summary>
        ''' Position notifications carry no values, so the new position must be read from its
        ''' source.
        ''' </summary>
        Sub PositionChanged()
        Sub PositionReset()
        Sub EncoderError()
        Sub PositionScaleChanged()

        ''' <summary>
        ''' The stagehand the state belongs to.
        ''' </summary>
        ReadOnly Property Stagehand As Stagehand

    End Interface
End Namespace
