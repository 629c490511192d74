' Assembles the clickable orientation cube from six labelled faces and three axis markers, and
' turns a click on a face into an OrbitToFace event. The constructor places every part, adds it
' both to Children and as a Visual3D child, and hooks each face's FaceClicked to
' HandleFaceClicked. HandleFaceClicked maps the face's text back to an OrbitalFace. The
' GetVisual3DChild and Visual3DChildrenCount overrides read from the same collection, so the 3D
' tree sees the parts in the order they were added.
Imports System.Collections.ObjectModel
Imports System.Windows.Media.Media3D
Imports System.Windows.Markup
Imports System.Windows.Media

Namespace Controls.OrbitControl
Public Class OrbitCubeModel
    Inherits ModelBase

    Public Delegate Sub OrbitToFaceEventHandler(ByVal sender As Object, ByVal face As OrbitalFace)

    Public Event OrbitToFace As OrbitToFaceEventHandler

    ''' <summary>
    ''' These texts are both the labels drawn on the faces and the keys HandleFaceClicked uses to
    ''' tell faces apart, so they must stay distinct.
    ''' </summary>
    Private Const FRONT_TEXT As String = "FRONT"
    Private Const BACK_TEXT As String = "BACK"
    Private Const LEFT_TEXT As String = "LEFT"
    Private Const RIGHT_TEXT As String = "RIGHT"
    Private Const TOP_TEXT As String = "TOP"
    Private Const BOTTOM_TEXT As String = "BOTTOM"

    ''' <summary>
    ''' The Visual3D child overrides index into this collection, so it must hold exactly the parts
    ''' passed to AddVisual3DChild, in the same order.
    ''' </summary>
    Protected _children As ObservableCollection(Of Visual3D) = New ObservableCollection(Of Visual3D)

    Public Sub New()

        Fill = New SolidColorBrush(Colors.CornflowerBlue)

        ' Each one-unit face is moved half a unit out along its axis, so together the six form a
        ' unit cube centered on the origin.
        Dim front = New CubeFaceModel(FRONT_TEXT, Colors.CornflowerBlue)
        front.OriginZ = 0.5
        Dim right = New CubeFaceModel(RIGHT_TEXT, Colors.CornflowerBlue)
        right.OriginX = 0.5
        right.RotationY = 90
        Dim left = New CubeFaceModel(LEFT_TEXT, Colors.CornflowerBlue)
        left.OriginX = -0.5
        ' Left and top use 270 rather than -90 because CubeFaceModel applies a rotation only when
        ' the angle is positive.
        left.RotationY = 270
        Dim back = New CubeFaceModel(BACK_TEXT, Colors.CornflowerBlue)
        back.OriginZ = -0.5
        back.RotationY = 180
        Dim top = New CubeFaceModel(TOP_TEXT, Colors.CornflowerBlue)
        top.OriginY = 0.5
        top.RotationX = 270
        Dim bottom = New CubeFaceModel(BOTTOM_TEXT, Colors.CornflowerBlue)
        bottom.OriginY = -0.5
        bottom.RotationX = 90

        ' The X, Y and Z markers sit along the three edges that meet at the corner (-0.5, -0.5,
        ' -0.5).
        Dim originXModel As OriginModel = New OriginModel("X", Colors.Red)
        originXModel.OriginX = 0.25
        originXModel.OriginY = -0.5
        originXModel.OriginZ = -0.5
        Dim originYModel As OriginModel = New OriginModel("Y", Colors.Green)
        originYModel.OriginX = -0.5
        originYModel.OriginY = 0.25
        originYModel.OriginZ = -0.5
        originYModel.RotationZ = 90
        Dim originZModel As OriginModel = New OriginModel("Z", Colors.Blue)
        originZModel.OriginX = -0.5
        originZModel.OriginY = -0.5
        originZModel.OriginZ = 0.25
        originZModel.RotationY = 270

        ' Each part goes into Children before it is registered with AddVisual3DChild, which keeps
        ' the collection and the visual children in step.
        Me.Children.Add(front)
        Me.Children.Add(right)
        Me.Children.Add(left)
        Me.Children.Add(back)
        Me.Children.Add(top)
        Me.Children.Add(bottom)

        AddVisual3DChild(front)
        AddVisual3DChild(right)
        AddVisual3DChild(left)
        AddVisual3DChild(back)
        AddVisual3DChild(top)
        AddVisual3DChild(bottom)

        Me.Children.Add(originXModel)
        Me.Children.Add(originYModel)
        Me.Children.Add(originZModel)

        AddVisual3DChild(originXModel)
        AddVisual3DChild(originYModel)
        AddVisual3DChild(originZModel)

        ' Only the six faces report clicks; the axis markers are not hooked.
        AddHandler top.FaceClicked, AddressOf HandleFaceClicked
        AddHandler bottom.FaceClicked, AddressOf HandleFaceClicked
        AddHandler left.FaceClicked, AddressOf HandleFaceClicked
        AddHandler right.FaceClicked, AddressOf HandleFaceClicked
        AddHandler front.FaceClicked, AddressOf HandleFaceClicked
        AddHandler back.FaceClicked, AddressOf HandleFaceClicked
    End Sub

    Private Sub HandleFaceClicked(ByVal face As CubeFaceModel)
        ' If the text matches none of the constants, orbitFace keeps the enum's default value, and
        ' that value is still raised.
        Dim orbitFace As OrbitalFace
        If face.Text = TOP_TEXT Then
            orbitFace = OrbitalFace.Top
        End If

        If face.Text = BOTTOM_TEXT Then
            orbitFace = OrbitalFace.Bottom
        End If

        If face.Text = LEFT_TEXT Then
            orbitFace = OrbitalFace.Left
        End If

        If face.Text = RIGHT_TEXT Then
            orbitFace = OrbitalFace.Right
        End If

        If face.Text = FRONT_TEXT Then
            orbitFace = OrbitalFace.Front
        End If

        If face.Text = BACK_TEXT Then
            orbitFace = OrbitalFace.Back
        End If

        RaiseEvent OrbitToFace(Me, orbitFace)
    End Sub

    Protected Overrides Function GetVisual3DChild(ByVal index As Integer) As System.Windows.Media.Media3D.Visual3D
        Return _children(index)
    End Function

    Public ReadOnly Property Children As ObservableCollection(Of Visual3D)
        Get
            Return _children
        End Get
    End Property

    Protected Overrides ReadOnly Property Visual3DChildrenCount As Integer
        Get
            Return _children.Count
        End Get
    End Property

    ''' <summary>
    ''' The cube has no geometry of its own; everything it shows comes from its children.
    ''' </summary>
    Protected Overrides Sub OnUpdateModel()
    End Sub

End Class
End Namespace
