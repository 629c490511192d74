Imports System.Windows
Imports System.Windows.Media
Imports System.Windows.Media.Media3D
Imports Petzold.Media3D
Imports Zenletix.SpikemarkCore

''' <summary>
''' The forward limit marker is a cone on a shared frozen mesh, and it is redrawn whenever
''' PositionOffset changes.
''' </summary>
Public Class FwdLimitModel
    Inherits ModelBase

    Public Sub New()
        Dim cm As New Cylinder
        cm.Radius1 = 1 / 1000
        cm.Radius2 = 1 / 4
        ' Point1 carries the 0.001 radius, so the tip sits at y = 1/2 - 1/8 = 0.375.
        cm.Point1 = New Point3D(0, (1 / 2) - (1 / 8), 0)
        _mesh = cm.Geometry
        ' The mesh is built once and frozen so that every rebuild can share it.
        _mesh.Freeze()
    End Sub

    Protected Overrides Sub OnPositionOffsetChanged(ByVal oldValue As Double, ByVal newValue As Double)
        MyBase.OnPositionOffsetChanged(oldValue, newValue)
        InvalidateModel()

    End Sub

    Protected Overrides Sub OnFillOpacityChanged(ByVal oldOpacity As Double, ByVal newOpacity As Double)
        ' If opacity == 1, the visibility will be set to Visible, otherwise it will be set to Hidden.
        If Doubles.AreEqual(newOpacity, 1, 0.001) Then
            Me.Visibility = Visibility.Visible
        Else
            ' In this case, to test to see if opacity modes are working, we set the visibility to hidden
            ' when the opacity hits zero as well as 0.5.
            Me.Visibility = Visibility.Hidden
        End If

    End Sub

    Protected Overrides Sub OnUpdateModel()
        Dim gm3d As New GeometryModel3D
        gm3d.Geometry = _mesh
        gm3d.Material = _
            New DiffuseMaterial(Fill)

        'we use a group of transforms as the transform3d group allows us to change the properties of the 
        'individual transforms later
        Dim tg3d As New Transform3DGroup
        ' This -90° turn about Z maps +Y onto +X, so the cone's tip points outward along X.
        Dim rty3d As New RotateTransform3D( _
            New AxisAngleRotation3D( _
                New Vector3D(0, 0, 1), -90))

        Dim rtyo3d As New RotateTransform3D( _
           New AxisAngleRotation3D( _
               New Vector3D(0, 1, 0), Me.RotationY))

        Dim ttot3d As New TranslateTransform3D(PositionOffset, 0, 0)

        ' The order matters: tip over, slide out by PositionOffset along X, then swing about Y by
        ' RotationY. Here PositionOffset is a radial distance and RotationY the angle, unlike the
        ' wagons.
        tg3d.Children.Add(rty3d)
        tg3d.Children.Add(ttot3d)
        tg3d.Children.Add(rtyo3d)

        gm3d.Transform = tg3d

        Visual3DModel = gm3d

    End Sub


End Class

''' <summary>
''' The reverse limit marker is a sphere of radius 0.25 on a shared frozen mesh, placed the same way
''' as the forward marker.
''' </summary>
Public Class RevLimitModel
    Inherits ModelBase

    Public Sub New()
        Dim sp As New SphereMesh
        sp.Radius = 1 / 4
        _mesh = sp.Geometry
        _mesh.Freeze()
    End Sub

    Protected Overrides Sub OnPositionOffsetChanged(ByVal oldValue As Double, ByVal newValue As Double)
        MyBase.OnPositionOffsetChanged(oldValue, newValue)
        InvalidateModel()

    End Sub

    Protected Overrides Sub OnFillOpacityChanged(ByVal oldOpacity As Double, ByVal newOpacity As Double)
        ' If opacity == 1, the visibility will be set to Visible, otherwise it will be set to Hidden.
        If Doubles.AreEqual(newOpacity, 1, 0.001) Then
            Me.Visibility = Visibility.Visible
        Else
            ' In this case, to test to see if opacity modes are working, we set the visibility to hidden
            ' when the opacity hits zero as well as 0.5.
            Me.Visibility = Visibility.Hidden
        End If
    End Sub


    Protected Overrides Sub OnUpdateModel()
        Dim gm3d As New GeometryModel3D
        gm3d.Geometry = _mesh
        gm3d.Material = _
            New DiffuseMaterial(Fill)

        'we use a group of transforms as the transform3d group allows us to change the properties of the 
        'individual transforms later
        Dim tg3d As New Transform3DGroup
        Dim rty3d As New RotateTransform3D( _
         New AxisAngleRotation3D( _
             New Vector3D(0, 1, 0), Me.RotationY))

        Dim ttot3d As New TranslateTransform3D(PositionOffset, 0, 0)

        ' The sphere is translated out by PositionOffset before being swung by RotationY;
        ' reversing the order would spin it in place.
        tg3d.Children.Add(ttot3d)
        tg3d.Children.Add(rty3d)
        gm3d.Transform = tg3d

        Visual3DModel = gm3d

    End Sub


End Class
