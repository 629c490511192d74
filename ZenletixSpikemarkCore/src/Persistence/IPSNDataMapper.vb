' Loads a PosiStageNet controller from XML for the given Show.
Namespace Persistence
    Public Interface IPSNDataMapper
        Inherits IDataMapper
        Property Show As Show
        Function Load(e As XElement) As PosiStageNet.PSNController
    End Interface
End Namespace
