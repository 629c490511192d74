Imports System.Windows.Media.Media3D

''' <summary>
''' Marks the periaktos target with the wagon's arrow only, as CircularWagonTargetModel does for
''' turntables, placed by PositionOffset about Y like the wagon.
''' </summary>
Public Class PeriaktosWagonTargetModel
    Inherits PeriaktosWagonModel

    Protected Overrides Sub OnUpdateModel()
        MyBase.OnUpdateModel()

        ' The first child is the body; the arrow stays.
        DirectCast(Visual3DModel, Model3DGroup).Children.RemoveAt(0)
    End Sub

End Class
