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

    End Interface
End Namespace
