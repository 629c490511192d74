' Computes where a floating panel should sit beside a chosen UI element, keeping it inside bounds
' given through the window-edge properties. Position stores the element and paddings, then
' BoundToWindow derives LeftPosition and TopPosition, whose setters raise change notifications.
' Setting the panel size or any window edge, or calling ScrollHappened, reruns that calculation,
' so the panel follows the element as layout changes. After ClearSelection the calculation does
' nothing, and the last positions stay as they were.
Imports System.Windows
Imports System.Windows.Controls.Primitives
Imports Zenletix.SpikemarkWPF.ViewModels

Namespace Models
    Public Class FlyOver
        Inherits BaseViewModel
        Private Const BOUNDS_PADDING As Double = 0

        ''' <summary>
        ''' Element the panel is anchored to; while it is Nothing, BoundToWindow changes nothing.
        ''' </summary>
        Private _currentUIElement As Object
        Private _leftPadding As Double = BOUNDS_PADDING
        Private _topPadding As Double = BOUNDS_PADDING
        ''' <summary>
        ''' Fixed extra room reserved below the panel when clamping against BottomOfWindow.
        ''' </summary>
        Private _bottomPadding As Double = 50

        Public Property ActualHeight As Double
            Get
                Return _ActualHeight
            End Get
            Set(value As Double)
                _ActualHeight = value
                NotifyPropertyChanged("ActualHeight")
                BoundToWindow()
            End Set
        End Property
        Private _ActualHeight As Double

        Public Property ActualWidth As Double
            Get
                Return _ActualWidth
            End Get
            Set(value As Double)
                _ActualWidth = value
                NotifyPropertyChanged("ActualWidth")
                BoundToWindow()
            End Set
        End Property
        Private _ActualWidth As Double

        Public Property TopOfWindow As Double
            Get
                Return _TopOfWindow
            End Get
            Set(value As Double)
                _TopOfWindow = value
                NotifyPropertyChanged("TopOfWindow")
                BoundToWindow()
            End Set
        End Property
        Private _TopOfWindow As Double

        Public Property BottomOfWindow As Double
            Get
                Return _BottomOfWindow
            End Get
            Set(value As Double)
                _BottomOfWindow = value
                NotifyPropertyChanged("BottomOfWindow")
                BoundToWindow()
            End Set
        End Property
        Private _BottomOfWindow As Double

        Public Property RightOfWindow As Double
            Get
                Return _RightOfWindow
            End Get
            Set(value As Double)
                _RightOfWindow = value
                NotifyPropertyChanged("RightOfWindow")
                BoundToWindow()
            End Set
        End Property
        Private _RightOfWindow As Double

        Public Property LeftPosition As Double
            Get
                Return _LeftPosition
            End Get
            Set(value As Double)
                _LeftPosition = value
                NotifyPropertyChanged("LeftPosition")
            End Set
        End Property
        Private _LeftPosition As Double

        Public Property TopPosition As Double
            Get
                Return _TopPosition
            End Get
            Set(value As Double)
                _TopPosition = value
                NotifyPropertyChanged("TopPosition")
            End Set
        End Property
        Private _TopPosition As Double

        ''' <summary>
        ''' Omitted paddings reset to zero rather than keeping earlier values, so a caller that
        ''' wants padding must pass it on every call.
        ''' </summary>
        Public Sub Position(uiElement As UIElement, Optional leftPadding As Double = 0, Optional topPadding As Double = 0)
            _leftPadding = leftPadding
            _topPadding = topPadding
            _currentUIElement = uiElement
            BoundToWindow()
        End Sub

        Public Sub ScrollHappened()
            BoundToWindow()
        End Sub

        Public Sub ClearSelection()
            _currentUIElement = Nothing
        End Sub

        ''' <summary>
        ''' Example: an element at window point (100, 200), sized 50x20, with left padding 5 gives
        ''' Left 155 and Top 180. With a panel width of 300 and RightOfWindow 400, 155 + 300 = 455
        ''' exceeds the edge, so Left falls back to 105.
        ''' </summary>
        Private Sub BoundToWindow()
            If _currentUIElement IsNot Nothing Then
                Dim myTranslation = _currentUIElement.TranslatePoint(New Point(0, 0), Window.GetWindow(_currentUIElement))
                LeftPosition = myTranslation.X + _currentUIElement.ActualWidth + _leftPadding
                ' Starts one element height above the element's top-left corner.
                TopPosition = myTranslation.Y - _currentUIElement.ActualHeight

                ' If the panel would overflow the right edge, it is placed from the element's left
                ' edge instead of beside it.
                LeftPosition = If(LeftPosition + ActualWidth > RightOfWindow, myTranslation.X + _leftPadding, LeftPosition)

                Dim boundTopOfWindow = TopOfWindow + BOUNDS_PADDING + _topPadding
                TopPosition = If(TopPosition < boundTopOfWindow, boundTopOfWindow, TopPosition)

                ' The bottom clamp runs last, so when the window is too short for both limits the
                ' bottom edge wins. For example, BottomOfWindow 600 with a panel height of 400
                ' caps Top at 600 - 400 - 50 = 150.
                Dim bottom = BottomOfWindow - ActualHeight - BOUNDS_PADDING - _topPadding - _bottomPadding
                TopPosition = If(TopPosition > bottom, bottom, TopPosition)
            End If
        End Sub

    End Class
End Namespace
