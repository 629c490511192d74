''' <summary>
''' Supplies no stagehands: each call to GetStagehands returns a new empty list.
''' </summary>
Public Class EmptyStagehandProvider
    Implements IStagehandProvider
    Public Function GetStagehands() As List(Of Stagehand) Implements IStagehandProvider.GetStagehands
        Return New List(Of Stagehand)
    End Function
End Class
