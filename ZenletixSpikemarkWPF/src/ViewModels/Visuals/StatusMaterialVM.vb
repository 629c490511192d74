' Implements IMaterialData by declaring its MaterialChanged event, which reports the affected face
' type.
Namespace ViewModels.Visuals
Public Class StatusMaterialVM
    Implements IMaterialData

#Region "Events"

    Public Event MaterialChanged(sender As Object, faceIndex As ModelFaceType) Implements IMaterialData.MaterialChanged
#End Region 'Events

End Class
End Namespace
