Imports System.Windows

''' <summary>
''' Base of the wagon parts of a motor model. Length runs along X, Height along Y and Width along
''' Z; a change of any of them, or of PositionOffset, redraws the model in OnUpdateModel.
''' </summary>
Public Class WagonModelBase
    Inherits ModelBase

    Public Shared LengthProperty As DependencyProperty = DependencyProperty.Register("Length", GetType(Double), GetType(WagonModelBase), New PropertyMetadata(1.0, AddressOf OnSizeChanged))
    Public Property Length As Double
        Get
            Return CDbl(GetValue(LengthProperty))
        End Get
        Set(ByVal value As Double)
            SetValue(LengthProperty, value)
        End Set
    End Property

    Public Shared WidthProperty As DependencyProperty = DependencyProperty.Register("Width", GetType(Double), GetType(WagonModelBase), New PropertyMetadata(1.0, AddressOf OnSizeChanged))
    Public Property Width As Double
        Get
            Return CDbl(GetValue(WidthProperty))
        End Get
        Set(ByVal value As Double)
            SetValue(WidthProperty, value)
        End Set
    End Property

    Private Shared Sub OnSizeChanged(ByVal d As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
        DirectCast(d, WagonModelBase).InvalidateModel()
    End Sub

    Public Shared HeightProperty As DependencyProperty = DependencyProperty.Register("Height", GetType(Double), GetType(WagonModelBase), New PropertyMetadata(1.0, AddressOf OnHeightChanged))
    Public Property Height As Double
        Get
            Return CDbl(GetValue(HeightProperty))
        End Get
        Set(ByVal value As Double)
            SetValue(HeightProperty, value)
        End Set
    End Property
    Private Shared Sub OnHeightChanged(ByVal d As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
        DirectCast(d, WagonModelBase).OnHeightChanged(CDbl(e.OldValue), CDbl(e.NewValue))
    End Sub
    ''' <summary>
    ''' Subclasses whose mesh depends on the height rebuild it here before the redraw.
    ''' </summary>
    Protected Overridable Sub OnHeightChanged(ByVal oldValue As Double, ByVal newValue As Double)
        InvalidateModel()
    End Sub

    ''' <summary>
    ''' The wagons place themselves by PositionOffset in OnUpdateModel, so a new offset redraws.
    ''' </summary>
    Protected Overrides Sub OnPositionOffsetChanged(ByVal oldValue As Double, ByVal newValue As Double)
        InvalidateModel()
    End Sub

End Class
