Namespace Persistence.V2
    ''' <summary> Class for the params parameter of the movement mappers' Load </summary>
    ''' <remarks>Build this parameter list with this class</remarks>
    Public Class StagehandMoveLoadParameters
        Implements IStagehandMoveLoadParameters

        Public Property Stagehand As Stagehand Implements IStagehandMoveLoadParameters.Stagehand
        Public Property Owner As Object Implements IStagehandMoveLoadParameters.Owner

        ''' <summary>
        ''' Owner takes the cue the movement belongs to. A Nothing stagehand makes the motor mapper
        ''' look the motor up by saved ID.
        ''' </summary>
        Public Sub New(cue As Models.OldCue, stagehand As Stagehand)
            Owner = cue
            Me.Stagehand = stagehand
        End Sub

    End Class
End Namespace
