' Draws the outline of a box as twelve thin bars sized by Length, Width and Height, and moves the
' whole outline by OffsetX, OffsetY and OffsetZ. Each of the six dependency properties has a
' shared change callback that casts the sender and forwards to an instance handler. Every one of
' those handlers only calls InvalidateModel, and the geometry itself is built solely in
' OnUpdateModel. That method makes three bar meshes, places four copies of each with translations,
' and freezes the resulting group before assigning it to Visual3DModel.
Imports System.Windows
Imports System.Windows.Media
Imports System.Windows.Media.Media3D
Imports Petzold.Media3D

''' <summary>
''' A model that represents the selection bounds indicator in 3d space.
''' </summary>
Public Class SelectionBoundsModel
    Inherits ModelBase

    ''' <summary>
    ''' Cross-section of every bar: each bar is 0.1 thick in its two short dimensions.
    ''' </summary>
    Private Const BOX_SIZE As Double = 0.1

    ''' <summary>
    ''' All six properties default to 0.0, so until they are set the bars along X, Z and Y have zero
    ''' length and all are translated to the origin.
    ''' </summary>
    Public Shared WidthProperty As DependencyProperty =
DependencyProperty.Register("Width",
 GetType(Double),
 GetType(SelectionBoundsModel),
 New PropertyMetadata(0.0, AddressOf OnWidthChanged))


    Public Shared LengthProperty As DependencyProperty =
DependencyProperty.Register("Length",
 GetType(Double),
 GetType(SelectionBoundsModel),
 New PropertyMetadata(0.0, AddressOf OnLengthChanged))


    Public Shared HeightProperty As DependencyProperty =
DependencyProperty.Register("Height",
 GetType(Double),
 GetType(SelectionBoundsModel),
 New PropertyMetadata(0.0, AddressOf OnHeightChanged))


    Public Shared OffsetXProperty As DependencyProperty =
DependencyProperty.Register("OffsetX",
 GetType(Double),
 GetType(SelectionBoundsModel),
 New PropertyMetadata(0.0, AddressOf OnOffsetXChanged))


    Public Shared OffsetYProperty As DependencyProperty =
DependencyProperty.Register("OffsetY",
 GetType(Double),
 GetType(SelectionBoundsModel),
 New PropertyMetadata(0.0, AddressOf OnOffsetYChanged))


    Public Shared OffsetZProperty As DependencyProperty =
DependencyProperty.Register("OffsetZ",
 GetType(Double),
 GetType(SelectionBoundsModel),
 New PropertyMetadata(0.0, AddressOf OnOffsetZChanged))


    Public Sub New()
    End Sub

    ''' <summary>
    ''' Parameter order is height, depth, width, not the BoxMesh property order. Passing (BOX_SIZE,
    ''' BOX_SIZE, Length) yields a bar long in Width, which OnUpdateModel lays along X.
    ''' </summary>
    Private Sub SetBoxDims(box As BoxMesh, height As Double, depth As Double, width As Double)
        box.Height = height
        box.Width = width
        box.Depth = depth
    End Sub

    ''' <summary>
    ''' Wraps one mesh's geometry in a frozen model with its own translation. The same BoxMesh feeds
    ''' four models that differ only in transform and share one material.
    ''' </summary>
    Private Function MakeModel(box As BoxMesh, transform As Transform3D, material As Material) As GeometryModel3D
        Dim boxModel As New GeometryModel3D() With {
                .Geometry = box.Geometry,
                .Transform = transform,
                .Material = material
            }
        boxModel.Freeze()
        Return boxModel
    End Function


    Public Property Width As Double
        Get
            Return GetValue(WidthProperty)
        End Get
        Set(value As Double)
            SetValue(WidthProperty, value)
        End Set
    End Property


    ''' <summary>
    ''' WPF invokes this shared callback for any instance whose Width changes. It unboxes the old
    ''' and new values and forwards them to the instance overload, the same pattern every property
    ''' below repeats.
    ''' </summary>
    Private Shared Sub OnWidthChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
        Dim baseModel = CType(d, SelectionBoundsModel)

        Dim oldValue = CType(e.OldValue, Double)
        Dim newValue = CType(e.NewValue, Double)

        baseModel.OnWidthChanged(oldValue, newValue)
    End Sub

    ''' <summary>
    ''' Both values are ignored: any change just marks the model stale so the next update rebuilds
    ''' all twelve bars.
    ''' </summary>
    Protected Sub OnWidthChanged(oldValue As Double, newValue As Double)
        InvalidateModel()
    End Sub

    Public Property Length As Double
        Get
            Return GetValue(LengthProperty)
        End Get
        Set(value As Double)
            SetValue(LengthProperty, value)
        End Set
    End Property


    Private Shared Sub OnLengthChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
        Dim baseModel = CType(d, SelectionBoundsModel)

        Dim oldValue = CType(e.OldValue, Double)
        Dim newValue = CType(e.NewValue, Double)

        baseModel.OnLengthChanged(oldValue, newValue)
    End Sub

    Protected Sub OnLengthChanged(oldValue As Double, newValue As Double)
        InvalidateModel()
    End Sub

    Public Property Height As Double
        Get
            Return GetValue(HeightProperty)
        End Get
        Set(value As Double)
            SetValue(HeightProperty, value)
        End Set
    End Property


    Private Shared Sub OnHeightChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
        Dim baseModel = CType(d, SelectionBoundsModel)

        Dim oldValue = CType(e.OldValue, Double)
        Dim newValue = CType(e.NewValue, Double)

        baseModel.OnHeightChanged(oldValue, newValue)
    End Sub

    Protected Sub OnHeightChanged(oldValue As Double, newValue As Double)
        InvalidateModel()
    End Sub

    Public Property OffsetX As Double
        Get
            Return GetValue(OffsetXProperty)
        End Get
        Set(value As Double)
            SetValue(OffsetXProperty, value)
        End Set
    End Property


    Private Shared Sub OnOffsetXChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
        Dim baseModel = CType(d, SelectionBoundsModel)

        Dim oldValue = CType(e.OldValue, Double)
        Dim newValue = CType(e.NewValue, Double)

        baseModel.OnOffsetXChanged(oldValue, newValue)
    End Sub

    Protected Sub OnOffsetXChanged(oldValue As Double, newValue As Double)
        InvalidateModel()
    End Sub

    Public Property OffsetY As Double
        Get
            Return GetValue(OffsetYProperty)
        End Get
        Set(value As Double)
            SetValue(OffsetYProperty, value)
        End Set
    End Property


    Private Shared Sub OnOffsetYChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
        Dim baseModel = CType(d, SelectionBoundsModel)

        Dim oldValue = CType(e.OldValue, Double)
        Dim newValue = CType(e.NewValue, Double)

        baseModel.OnOffsetYChanged(oldValue, newValue)
    End Sub

    Protected Sub OnOffsetYChanged(oldValue As Double, newValue As Double)
        InvalidateModel()
    End Sub

    Public Property OffsetZ As Double
        Get
            Return GetValue(OffsetZProperty)
        End Get
        Set(value As Double)
            SetValue(OffsetZProperty, value)
        End Set
    End Property


    Private Shared Sub OnOffsetZChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
        Dim baseModel = CType(d, SelectionBoundsModel)

        Dim oldValue = CType(e.OldValue, Double)
        Dim newValue = CType(e.NewValue, Double)

        baseModel.OnOffsetZChanged(oldValue, newValue)
    End Sub

    Protected Sub OnOffsetZChanged(oldValue As Double, newValue As Double)
        InvalidateModel()
    End Sub

    ''' <summary>
    ''' corner1 gives the four bars along X, corner2 the four along Z, and edge the four upright
    ''' bars along Y. All of them reuse one material made from Fill.
    ''' </summary>
    Protected Overrides Sub OnUpdateModel()
        Dim corner1 As New BoxMesh
        Dim corner2 As New BoxMesh
        Dim edge As New BoxMesh

        Dim group As New Model3DGroup()
        Dim shared_matl As New DiffuseMaterial(Me.Fill)

        MyBase.OnUpdateModel()
        SetBoxDims(corner1, BOX_SIZE, BOX_SIZE, Length)
        SetBoxDims(corner2, BOX_SIZE, Width, BOX_SIZE)
        SetBoxDims(edge, Height, BOX_SIZE, BOX_SIZE)
        ' Worked case with Length 4, Width 2, Height 3: the X bars are translated to x 2, y 0 or
        ' 3, z ±1. The Z bars go to x 0 or 4, y 0 or 3, z 0, and the upright bars to x 0 or 4, y
        ' 1.5, z ±1.
        Dim transform As New TranslateTransform3D(Length / 2, 0, Width / 2)
        group.Children.Add(MakeModel(corner1, transform, shared_matl))
        transform = New TranslateTransform3D(Length / 2, 0, -Width / 2)
        group.Children.Add(MakeModel(corner1, transform, shared_matl))
        transform = New TranslateTransform3D(Length / 2, Height, Width / 2)
        group.Children.Add(MakeModel(corner1, transform, shared_matl))
        transform = New TranslateTransform3D(Length / 2, Height, -Width / 2)
        group.Children.Add(MakeModel(corner1, transform, shared_matl))
        transform = New TranslateTransform3D(0, 0, 0)
        group.Children.Add(MakeModel(corner2, transform, shared_matl))
        transform = New TranslateTransform3D(Length, 0, 0)
        group.Children.Add(MakeModel(corner2, transform, shared_matl))
        transform = New TranslateTransform3D(0, Height, 0)
        group.Children.Add(MakeModel(corner2, transform, shared_matl))
        transform = New TranslateTransform3D(Length, Height, 0)
        group.Children.Add(MakeModel(corner2, transform, shared_matl))
        transform = New TranslateTransform3D(0, Height / 2, Width / 2)
        group.Children.Add(MakeModel(edge, transform, shared_matl))
        transform = New TranslateTransform3D(0, Height / 2, -Width / 2)
        group.Children.Add(MakeModel(edge, transform, shared_matl))
        transform = New TranslateTransform3D(Length, Height / 2, -Width / 2)
        group.Children.Add(MakeModel(edge, transform, shared_matl))
        transform = New TranslateTransform3D(Length, Height / 2, Width / 2)
        group.Children.Add(MakeModel(edge, transform, shared_matl))

        ' The offsets move the whole group in one transform, so the bar translations above stay
        ' relative to the origin.
        group.Transform = New TranslateTransform3D(Me.OffsetX, Me.OffsetY, Me.OffsetZ)
        ' Freezing the group, which also freezes its children, makes the assigned model immutable.
        ' A later change must build a new group rather than edit this one.
        group.Freeze()
        Me.Visual3DModel = group
    End Sub

End Class
