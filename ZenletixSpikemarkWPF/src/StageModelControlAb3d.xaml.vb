' Sets up a 3D scene control in which pointing at a registered object turns it red, moving away
' turns it blue, and clicking it shows a message box with its name. The constructor names the
' visuals and creates both materials. The Loaded handler builds the event manager on the viewport
' and registers four boxes through shared handlers. The enter handler stores what was hit in two
' fields, and the leave handler reads those fields to undo the color and then clears them. The
' viewport is disposed when the control unloads.
Imports Ab3d
Imports Ab3d.DirectX.Utilities
Imports Ab3d.DirectX.Common
Imports System.Windows.Media.Media3D
Imports System.Windows
Imports Ab3d.DirectX

Partial Public Class StageModelControlAb3d
    Private _selectedMaterial As DiffuseMaterial
    Private _unSelectedMaterial As DiffuseMaterial
    Private _dxEventManager3D As DXEventManager3D

    Private _selectedVisual3D As Visual3D
    Private _selectedGeometryModel3D As GeometryModel3D


    Sub New()
        ' This call is required by the designer.
        InitializeComponent()

        ' Bindings in the XAML resolve against this control's own properties.
        DataContext = Me

        ' Red marks the object under the mouse and blue is restored when the mouse leaves.
        _selectedMaterial = New DiffuseMaterial(Media.Brushes.Red)
        _unSelectedMaterial = New DiffuseMaterial(Media.Brushes.Blue)

        ' Set Name to Visual3D objects.
        LowerBoxVisual3D.SetName("LowerBoxVisual3D")
        ' These names are read back by RegisterEventSource and end up in the click message.
        PassageBoxVisual3D.SetName("PassageBoxVisual3D")
        UpperBoxVisual3D.SetName("UpperBoxVisual3D")
        MovableVisualParent.SetName("MovableVisualParent")
        MovableBoxVisual3D.SetName("MovableBoxVisual3D")
        ArrowLineVisual3D.SetName("ArrowLineVisual3D")
        Cylinder1.SetName("Cylinder1")
        Cylinder2.SetName("Cylinder2")
        Cylinder3.SetName("Cylinder3")
        TransparentPlaneVisual3D.SetName("TransparentPlaneVisual3D")

        _selectedMaterial = New DiffuseMaterial(Media.Brushes.Red)
        _unSelectedMaterial = New DiffuseMaterial(Media.Brushes.Blue)

        AddHandler Me.Loaded, AddressOf DXEventManager3DWrapperSample_Loaded
        ' Disposing the viewport on unload releases its DirectX resources along with the control.
        AddHandler Me.Unloaded, Sub() MainDXViewportView.Dispose()
    End Sub

    Public Sub DXEventManager3DWrapperSample_Loaded(sender As Object, e As RoutedEventArgs)
        ' Must run before the RegisterEventSource calls below, which use this field.
        _dxEventManager3D = New DXEventManager3D(MainDXViewportView) ' also try CombinedDXEventManager3D

        ' To improve performance you can register objects that should not give mouse events (for example transparent planes)
        ' We do not want to get mouse events from the TransparentPlaneVisual3D 
        _dxEventManager3D.RegisterExcludedVisual3D(TransparentPlaneVisual3D)


        RegisterEventSource(LowerBoxVisual3D)
        RegisterEventSource(PassageBoxVisual3D)
        RegisterEventSource(UpperBoxVisual3D)
        RegisterEventSource(MovableBoxVisual3D)

    End Sub

    Private Sub RegisterEventSource(visual3D As Visual3D)
        Dim eventSource3D As New VisualEventSource3D(visual3D)
        ' The event source takes the name given with SetName, so clicks can report which object
        ' was hit.
        eventSource3D.Name = visual3D.GetName()
        AddHandler eventSource3D.MouseEnter, AddressOf eventSource3D_MouseEnter
        AddHandler eventSource3D.MouseLeave, AddressOf eventSource3D_MouseLeave
        AddHandler eventSource3D.MouseClick, AddressOf eventSource3D_MouseClick

        _dxEventManager3D.RegisterEventSource3D(eventSource3D)
    End Sub

    Private Sub RegisterEventSource(model3D As Model3D)
        ' Same registration as the Visual3D overload, but it wraps a Model3D in a
        ' ModelEventSource3D.
        Dim eventSource3D As New ModelEventSource3D(model3D)
        eventSource3D.Name = model3D.GetName()
        AddHandler eventSource3D.MouseEnter, AddressOf eventSource3D_MouseEnter
        AddHandler eventSource3D.MouseLeave, AddressOf eventSource3D_MouseLeave
        AddHandler eventSource3D.MouseClick, AddressOf eventSource3D_MouseClick

        _dxEventManager3D.RegisterEventSource3D(eventSource3D)
    End Sub


    ' eventSource3d_MouseEnter is raised when mouse is moved over any of the registered event sources.
    Private Sub eventSource3D_MouseEnter(sender As Object, e As EventManager3D.Mouse3DEventArgs)
        ' With no hit result, nothing is recorded, so the following leave recolors nothing.
        If e.RayHitResult Is Nothing Then
            _selectedVisual3D = Nothing
            _selectedGeometryModel3D = Nothing
            Return
        End If


        ' If the hit node wraps a WPF GeometryModel3D, only that model is recolored and
        ' remembered. Otherwise the whole visual is recolored through ChangeColor.
        _selectedVisual3D = CType(e.RayHitResult, DXHitTestResult).HitSceneNode.GetVisual3D(True)
        Dim geometryModel3DNode = TryCast(CType(e.RayHitResult, DXHitTestResult).HitSceneNode, Ab3d.DirectX.Models.WpfGeometryModel3DNode)
        If Not geometryModel3DNode Is Nothing Then
            _selectedGeometryModel3D = geometryModel3DNode.GeometryModel3D
            geometryModel3DNode.GeometryModel3D.Material = _selectedMaterial

        Else : _selectedGeometryModel3D = Nothing
            ChangeColor(_selectedVisual3D, _selectedMaterial)
        End If
    End Sub

    Private Sub eventSource3D_MouseLeave(sender As Object, e As EventManager3D.Mouse3DEventArgs)
        ' Checks the geometry model first, matching the enter handler, so only the part that
        ' turned red is set back.
        If _selectedGeometryModel3D IsNot Nothing Then
            _selectedGeometryModel3D.Material = _unSelectedMaterial
        ElseIf _selectedVisual3D IsNot Nothing Then

            ChangeColor(_selectedVisual3D, _unSelectedMaterial)
        End If

        ' Clearing both fields means a repeated leave without a new enter changes no colors.
        _selectedVisual3D = Nothing
        _selectedGeometryModel3D = Nothing
    End Sub

    Private Sub eventSource3D_MouseClick(sender As Object, e As EventManager3D.MouseButton3DEventArgs)
        ' Name is the one copied onto the event source at registration.
        System.Windows.Forms.MessageBox.Show("Mouse Clicked on " + e.HitEventSource3D.Name)
    End Sub

    Private Sub ChangeColor(visual3D As Visual3D, material As DiffuseMaterial)
        Dim baseModelVisual3D = TryCast(visual3D, Ab3d.Visuals.BaseModelVisual3D)
        If Not baseModelVisual3D Is Nothing Then
            baseModelVisual3D.Material = material
            Return
        End If

        ' Line visuals take no material, so their LineColor is set from the material's Color
        ' property.
        Dim lineVisual3D = TryCast(visual3D, Ab3d.Visuals.BaseLineVisual3D)
        If Not lineVisual3D Is Nothing Then
            lineVisual3D.LineColor = material.Color
            Return
        End If

        ' A ModelVisual3D is handled by recursing into its children, so a group of two boxes gets
        ' both recolored. Visuals of any other type are left unchanged.
        Dim group = TryCast(visual3D, ModelVisual3D)
        If Not group Is Nothing Then
            For Each singleVisual3D As Visual3D In group.Children
                ChangeColor(singleVisual3D, material)
            Next singleVisual3D
        End If
    End Sub
End Class
