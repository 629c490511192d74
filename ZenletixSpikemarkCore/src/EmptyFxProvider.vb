''' <summary>
''' Supplies no effects: each call returns a new empty list and ignores excludeFx.
''' </summary>
Public Class EmptyFxProvider
    Implements IFxProvider
    Public Function GetFxs(Optional excludeFx As Stagehand = Nothing) As List(Of Fx) Implements IFxProvider.GetFxs
        Return New List(Of Fx)
    End Function
End Class
