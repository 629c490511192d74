''' <summary>
''' Returns a list of Fx, optionally excluding the Stagehand passed as excludeFx.
''' </summary>
Public Interface IFxProvider
    Function GetFxs(Optional excludeFx As Stagehand = Nothing) As List(Of Fx)
End Interface
