' Builds a small horizontal WPF label from three text blocks (a value, its units and a fixed time
' suffix) and keeps it in step with this object's properties. The constructor sets defaults, then
' Build creates the panel. Build binds the panel's background, margin and visibility, and each
' block's text and colour, with this instance as the binding source. As a result, later
' assignments to those properties reach the element through PropertyChanged. The suffix is chosen
' once from IsSpeed during Build, so IsSpeed must be set before Build runs.
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Data
Imports System.Windows.Media

Namespace TrajectoryGraph
	Public Class GraphLabel
		Implements INotifyPropertyChanged

		''' <summary>
		''' Raised by every setter except LabelElement and IsSpeed; the bindings created in Build
		''' listen to it.
		''' </summary>
		Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
        ''' <summary>
        ''' Holds the StackPanel made by Build, handed out through LabelElement.
        ''' </summary>
        Private _GraphLabel As UIElement
        Private _isVisible As Visibility
        Private _color As SolidColorBrush
        Private _backgroundColor As SolidColorBrush
        Private _label As String
        Private _units As String
        Private _margin As Thickness
        Private _IsSpeed As Boolean


        ''' <summary>
        ''' IsSpeed is assigned first because Build reads it once to pick the suffix. Label and
        ''' Units are not set here, so both text blocks stay empty until those properties are
        ''' assigned.
        ''' </summary>
        Public Sub New(showSpeed As Boolean)
            IsSpeed = showSpeed
            Color = Brushes.Black
            BackgroundColor = Brushes.Transparent
            Visibility = Visibility.Visible
            Margin = New Thickness(0, 0, 0, 0)
            Build()
        End Sub

        ''' <summary>
        ''' Raises no change notification, so a consumer that read it before a new value was stored
        ''' keeps the old element.
        ''' </summary>
        Public Property LabelElement As UIElement
            Get
                Return _GraphLabel
            End Get
            Set(ByVal value As UIElement)
                _GraphLabel = value
            End Set
        End Property

        Public Property Visibility As Visibility
            Get
                Return _isVisible
            End Get
            Set(ByVal value As Visibility)
                _isVisible = value
                NotifyPropertyChanged()
            End Set
        End Property

        Public Property Color As SolidColorBrush
            Get
                Return _color
            End Get
            Set(ByVal value As SolidColorBrush)
                _color = value
                NotifyPropertyChanged()
            End Set
        End Property

        Public Property BackgroundColor As SolidColorBrush
            Get
                Return _backgroundColor
            End Get
            Set(ByVal value As SolidColorBrush)
                _backgroundColor = value
                NotifyPropertyChanged()
            End Set
        End Property

        Public Property Label As String
            Get
                Return _label
            End Get
            Set(ByVal value As String)
                _label = value
                NotifyPropertyChanged()
            End Set
        End Property

        Public Property Units As String
            Get
                Return _units
            End Get
            Set(ByVal value As String)
                _units = value
                NotifyPropertyChanged()
            End Set
        End Property

        Public Property Margin As Thickness
            Get
                Return _margin
            End Get
            Set(ByVal value As Thickness)
                _margin = value
                NotifyPropertyChanged()
            End Set
        End Property

        ''' <summary>
        ''' Neither notified nor bound. Build writes the suffix text directly from this value, so
        ''' changing it after construction leaves the displayed suffix unchanged.
        ''' </summary>
        Public Property IsSpeed As Boolean
            Get
                Return _IsSpeed
            End Get
            Set(ByVal value As Boolean)
                _IsSpeed = value
            End Set
        End Property

        Private Sub Build()

            Dim labelPanel As New System.Windows.Controls.StackPanel() With {
                .Orientation = System.Windows.Controls.Orientation.Horizontal
            }

            ' Each binding's path string must match the property name that NotifyPropertyChanged
            ' raises, because this instance is the source.
            Dim backBinding As New Binding("BackgroundColor") With {
                .Source = Me
            }
            BindingOperations.SetBinding(labelPanel, System.Windows.Controls.StackPanel.BackgroundProperty, backBinding)

            Dim marginBinding As New Binding("Margin") With {
                .Source = Me
            }
            BindingOperations.SetBinding(labelPanel, System.Windows.Controls.StackPanel.MarginProperty, marginBinding)

            Dim visibilityBinding As New Binding("Visibility") With {
                .Source = Me
            }
            BindingOperations.SetBinding(labelPanel, System.Windows.Controls.StackPanel.VisibilityProperty, visibilityBinding)

            ' The panel shows labelBlock, then unitsBlock (1 unit gap), then suffixBlock. For
            ' example, Label "12" and Units "mm" on a speed label read as "12 mm/s" with a narrow
            ' gap.
            Dim labelBlock As New System.Windows.Controls.TextBlock() With {
                .FontSize = 10
            }
            Dim txtLabel As New Binding("Label") With {
                .Source = Me
            }
            BindingOperations.SetBinding(labelBlock, System.Windows.Controls.TextBlock.TextProperty, txtLabel)
            ' Color is bound separately on all three text blocks, so one assignment recolours the
            ' whole label.
            Dim txtColor As New Binding("Color") With {
                .Source = Me
            }
            BindingOperations.SetBinding(labelBlock, System.Windows.Controls.TextBlock.ForegroundProperty, txtColor)

            Dim unitsBlock As New System.Windows.Controls.TextBlock() With {
            .FontSize = 10,
            .Margin = New Thickness(1, 0, 0, 0)
                }

            Dim txtUnits As New Binding("Units") With {
            .Source = Me
                }
            BindingOperations.SetBinding(unitsBlock, System.Windows.Controls.TextBlock.TextProperty, txtUnits)

            Dim txtColorU As New Binding("Color") With {
            .Source = Me
                }
            BindingOperations.SetBinding(unitsBlock, System.Windows.Controls.TextBlock.ForegroundProperty, txtColorU)

            Dim suffixBlock As New System.Windows.Controls.TextBlock() With {
                .FontSize = 10,
                .Margin = New Thickness(0, 0, 0, 0)
            }

            Dim txtColor2 As New Binding("Color") With {
                .Source = Me
            }
            BindingOperations.SetBinding(suffixBlock, System.Windows.Controls.TextBlock.ForegroundProperty, txtColor2)

            ' When showSpeed is False the suffix is "s", so Label "12" with Units "m" reads as "12
            ' ms".
            If IsSpeed Then
                suffixBlock.Text = "/s"
            Else
                suffixBlock.Text = "s"

            End If

            ' Child order sets the left-to-right order in the horizontal panel.
            labelPanel.Children.Add(labelBlock)
            labelPanel.Children.Add(unitsBlock)
            labelPanel.Children.Add(suffixBlock)
            LabelElement = labelPanel
        End Sub
        ''' <summary>
        ''' CallerMemberName fills in the calling setter's name, which is the path each binding
        ''' watches. An empty name, if raised, is treated by WPF as all properties changed.
        ''' </summary>
        Private Sub NotifyPropertyChanged(<Runtime.CompilerServices.CallerMemberName> Optional propertyName As String = "")
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
        End Sub
    End Class
End Namespace
