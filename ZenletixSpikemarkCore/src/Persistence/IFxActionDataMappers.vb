' Mappers for Fx actions. Each IFxActionDataMapper loads one IFXAction, and the base mapper holds
' one for each kind: activate output, deactivate stagehand, disable output, run cue, run next cue
' and soft stop.
Namespace Persistence
    Public Interface IFxActionDataMapper
        Inherits IDataMapper

        Property Show As Show

        Function Load(e As XElement) As FxActions.IFXAction

    End Interface

    Public Interface IFxBaseActionDataMapper
        Inherits IDataMapper

        Property Show As Show
        Property ActivateFxOutputMapper As IFxActionDataMapper
        Property DeactivateStagehandMapper As IFxActionDataMapper
        Property DisableFxOutputMapper As IFxActionDataMapper
        Property RunCueMapper As IFxActionDataMapper
        Property RunNextCueMapper As IFxActionDataMapper
        Property SoftStopMapper As IFxActionDataMapper

        ''' <summary>
        ''' A Sub, so it returns nothing, unlike the other Load members here.
        ''' </summary>
        Sub Load(e As XElement)

    End Interface
End Namespace
