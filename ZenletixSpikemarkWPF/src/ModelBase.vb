' Serves as the base for the 3D parts: a UIElement3D that exposes bound data, placement,
' orientation and fill as dependency properties. Each property's shared callback casts the sender
' back to ModelBase. Data, PositionOffset and FillOpacity forward their old and new values to
' overridable instance methods. Fill, origin and rotation call InvalidateModel instead, which
' makes WPF run OnUpdateModel again so derived classes rebuild geometry or transforms from the
' current values.
Imports System.Windows
Imports System.Windows.Media
Imports System.Windows.Media.Media3D
Imports Zenletix.SpikemarkWPF.Controls

''' <summary>
''' Builds no geometry itself; OnUpdateModel in derived classes does that from the properties below.
''' </summary>
Public Class ModelBase : Inherits UIElement3D

    ''' <summary>
    ''' Typed as Object so any view model can be attached; derived classes decide in OnDataChanged
    ''' what they accept.
    ''' </summary>
    Public Shared DataProperty As DependencyProperty = DependencyProperty.Register("Data", GetType(Object), GetType(ModelBase), New PropertyMetadata(Nothing, AddressOf OnDataChanged))
    Public Property Data As Object
        Get
            Return GetValue(DataProperty)
        End Get
        Set(ByVal value As Object)
            SetValue(DataProperty, value)
        End Set
    End Property
    ''' <summary>
    ''' WPF calls this only when the effective value changes, so assigning the same object again
    ''' triggers nothing.
    ''' </summary>
    Private Shared Sub OnDataChanged(ByVal d As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
        Dim model As ModelBase = DirectCast(d, ModelBase)
        Dim oldValue As Object = e.OldValue
        Dim newValue As Object = e.NewValue
        model.OnDataChanged(oldValue, newValue)
    End Sub
    ''' <summary>
    ''' Runs after the new value is stored, so Data already returns newValue inside overrides.
    ''' </summary>
    Protected Overridable Sub OnDataChanged(ByVal oldValue As Object, ByVal newValue As Object)

    End Sub

    Public Shared PositionOffsetProperty As DependencyProperty = DependencyProperty.Register("PositionOffset", GetType(Double), GetType(ModelBase), New PropertyMetadata(CDbl(0), AddressOf OnPositionOffsetChanged))
    Public Property PositionOffset As Double
        Get
            Return CDbl(GetValue(PositionOffsetProperty))
        End Get
        Set(ByVal value As Double)
            SetValue(PositionOffsetProperty, value)
        End Set
    End Property
    Private Shared Sub OnPositionOffsetChanged(ByVal d As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
        Dim model As ModelBase = DirectCast(d, ModelBase)
        Dim oldValue As Double = CDbl(e.OldValue)
        Dim newValue As Double = CDbl(e.NewValue)
        model.OnPositionOffsetChanged(oldValue, newValue)
    End Sub
    ''' <summary>
    ''' Empty here; PositionOffset has no effect unless a derived class overrides this.
    ''' </summary>
    Protected Overridable Sub OnPositionOffsetChanged(ByVal oldValue As Double, ByVal newValue As Double)

    End Sub

    ''' <summary>
    ''' Defaults to a gray SolidColorBrush created once in the metadata, so every model without its
    ''' own Fill shares that one instance.
    ''' </summary>
    Public Shared FillProperty As DependencyProperty = DependencyProperty.Register("Fill", GetType(System.Windows.Media.Brush), GetType(ModelBase), New PropertyMetadata(New System.Windows.Media.SolidColorBrush(Colors.Gray), AddressOf OnFillChanged))
    Public Property Fill As System.Windows.Media.Brush
        Get
            Return CType(GetValue(FillProperty), System.Windows.Media.Brush)
        End Get
        Set(ByVal value As System.Windows.Media.Brush)
            SetValue(FillProperty, value)
        End Set
    End Property
    ''' <summary>
    ''' Changing Fill only invalidates the model; the brush takes effect when derived code rebuilds
    ''' it.
    ''' </summary>
    Private Shared Sub OnFillChanged(ByVal d As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
        Dim model As ModelBase = DirectCast(d, ModelBase)
        model.InvalidateModel()
    End Sub

    ''' <summary>
    ''' Defaults to 1, fully opaque.
    ''' </summary>
    Public Shared FillOpacityProperty As DependencyProperty = DependencyProperty.Register("FillOpacity", GetType(Double), GetType(ModelBase), New PropertyMetadata(CDbl(1), AddressOf OnFillOpacityChanged))
    Public Property FillOpacity As Double
        Get
            Return CDbl(GetValue(FillOpacityProperty))
        End Get
        Set(ByVal value As Double)
            SetValue(FillOpacityProperty, value)
        End Set
    End Property
    Private Shared Sub OnFillOpacityChanged(ByVal d As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
        Dim model As ModelBase = DirectCast(d, ModelBase)
        Dim oldValue As Double = CDbl(e.OldValue)
        Dim newValue As Double = CDbl(e.NewValue)
        model.OnFillOpacityChanged(oldValue, newValue)
    End Sub
    ''' <summary>
    ''' A frozen brush cannot be changed, so it is first replaced by an editable clone, and that
    ''' Fill assignment re-enters OnFillChanged and invalidates the model. Example: a frozen gray
    ''' brush with FillOpacity set to 0.4 becomes a gray clone whose Opacity is 0.4, and the
    ''' original stays untouched. An unfrozen brush is edited in place, so everything else holding
    ''' that brush changes too.
    ''' </summary>
    Protected Overridable Sub OnFillOpacityChanged(ByVal oldOpacity As Double, ByVal newOpacity As Double)
        If Fill.IsFrozen Then
            Fill = Fill.Clone()
        End If
        Fill.Opacity = newOpacity
    End Sub

    ''' <summary>
    ''' The origin and rotation properties all follow one pattern: any change calls InvalidateModel,
    ''' so OnUpdateModel runs again and rebuilds the transform from all six values together.
    ''' </summary>
    Public Shared OriginXProperty As DependencyProperty = DependencyProperty.Register("OriginX", GetType(Double), GetType(ModelBase), New PropertyMetadata(CDbl(0), AddressOf OnOriginXChanged))
    Public Property OriginX As Double
        Get
            Return CDbl(GetValue(OriginXProperty))
        End Get
        Set(ByVal value As Double)
            SetValue(OriginXProperty, value)
        End Set
    End Property
    Private Shared Sub OnOriginXChanged(ByVal d As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
        Dim model As ModelBase = DirectCast(d, ModelBase)
        model.InvalidateModel()
    End Sub

    Public Shared OriginYProperty As DependencyProperty = DependencyProperty.Register("OriginY", GetType(Double), GetType(ModelBase), New PropertyMetadata(CDbl(0), AddressOf OnOriginYChanged))
    Public Property OriginY As Double
        Get
            Return CDbl(GetValue(OriginYProperty))
        End Get
        Set(ByVal value As Double)
            SetValue(OriginYProperty, value)
        End Set
    End Property
    Private Shared Sub OnOriginYChanged(ByVal d As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
        Dim model As ModelBase = DirectCast(d, ModelBase)
        model.InvalidateModel()
    End Sub

    Public Shared OriginZProperty As DependencyProperty = DependencyProperty.Register("OriginZ", GetType(Double), GetType(ModelBase), New PropertyMetadata(CDbl(0), AddressOf OnOriginZChanged))
    Public Property OriginZ As Double
        Get
            Return CDbl(GetValue(OriginZProperty))
        End Get
        Set(ByVal value As Double)
            SetValue(OriginZProperty, value)
        End Set
    End Property
    Private Shared Sub OnOriginZChanged(ByVal d As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
        Dim model As ModelBase = DirectCast(d, ModelBase)
        model.InvalidateModel()
    End Sub

    ''' <summary>
    ''' Rotation values are angles in degrees, the unit AxisAngleRotation3D takes in the derived
    ''' OnUpdateModel.
    ''' </summary>
    Public Shared RotationXProperty As DependencyProperty = DependencyProperty.Register("RotationX", GetType(Double), GetType(ModelBase), New PropertyMetadata(CDbl(0), AddressOf OnOrientationXChanged))
    Public Property RotationX As Double
        Get
            Return CDbl(GetValue(RotationXProperty))
        End Get
        Set(ByVal value As Double)
            SetValue(RotationXProperty, value)
        End Set
    End Property
    Private Shared Sub OnOrientationXChanged(ByVal d As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
        Dim model As ModelBase = DirectCast(d, ModelBase)
        model.InvalidateModel()
    End Sub

    Public Shared RotationYProperty As DependencyProperty = DependencyProperty.Register("RotationY", GetType(Double), GetType(ModelBase), New PropertyMetadata(CDbl(0), AddressOf OnOrientationYChanged))
    Public Property RotationY As Double
        Get
            Return CDbl(GetValue(RotationYProperty))
        End Get
        Set(ByVal value As Double)
            SetValue(RotationYProperty, value)
        End Set
    End Property
    Private Shared Sub OnOrientationYChanged(ByVal d As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
        Dim model As ModelBase = DirectCast(d, ModelBase)
        model.InvalidateModel()
    End Sub

    Public Shared RotationZProperty As DependencyProperty = DependencyProperty.Register("RotationZ", GetType(Double), GetType(ModelBase), New PropertyMetadata(CDbl(0), AddressOf OnOrientationZChanged))
    Public Property RotationZ As Double
        Get
            Return CDbl(GetValue(RotationZProperty))
        End Get
        Set(ByVal value As Double)
            SetValue(RotationZProperty, value)
        End Set
    End Property
    Private Shared Sub OnOrientationZChanged(ByVal d As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
        Dim model As ModelBase = DirectCast(d, ModelBase)
        model.InvalidateModel()
    End Sub

    Protected _mesh As Geometry3D

End Class
