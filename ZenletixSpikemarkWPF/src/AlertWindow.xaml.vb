' Shows a modal alert whose whole life runs inside the constructor. The alert type picks which of
' the OK, Cancel, Yes and No buttons are visible and which button gets focus. The window is its
' own DataContext, so the XAML reads the title, message and visibility properties from this class.
' Because ShowDialog runs in New, the constructor returns only after the window closes, and
' callers then read Returns.
Imports System.Windows

''' <summary>
''' Interaction logic for AlertWindow.xaml
''' </summary>
Public Class AlertWindow
    ''' <summary>
    ''' Error has no case in SetVisibility and no case in ApplyFocus, so it gets the OK-only layout
    ''' with OK focused.
    ''' </summary>
    Public Enum ALERT_TYPE
        Info
        Warning
        [Error]
        YesNo
        OKCancel
        YesCancelWarning
    End Enum

    Private ReadOnly _title As String = "Alert"
    Private ReadOnly _message As String = "This is a test alert message."

    Private ReadOnly _alertType As ALERT_TYPE = AlertWindow.ALERT_TYPE.Info
    ''' <summary>
    ''' Stays False unless Truthy_Close runs, so closing the window any other way reports False.
    ''' </summary>
    Private _returns As Boolean = False
    Public Sub New(title As String, message As String, alertType As ALERT_TYPE)

        _title = title
        _message = message
        _alertType = alertType

        ' The flags and DataContext are set before InitializeComponent, so the bindings find final
        ' values when the controls are built.
        SetVisibility(_alertType)
        Me.DataContext = Me

        InitializeComponent()
        ApplyFocus(_alertType)
        ' ShowAlert blocks in ShowDialog, so nothing after this line runs until the dialog closes.
        ShowAlert()
    End Sub

    Private Sub ShowAlert()
        Me.WindowStartupLocation = Windows.WindowStartupLocation.CenterScreen
        ApplyFocus(_alertType)
        Me.ShowDialog()
    End Sub

    Public ReadOnly Property TitleMessage As String
        Get
            Return _title
        End Get
    End Property

    Public ReadOnly Property Message As String
        Get
            Return _message
        End Get
    End Property

    Public ReadOnly Property AlertType As ALERT_TYPE
        Get
            Return _alertType
        End Get
    End Property

    Public ReadOnly Property Returns As Boolean
        Get
            Return _returns
        End Get
    End Property

    Private _oKButtonVisible As Boolean = True
    Private _cancelButtonVisible As Boolean = False

    Private _yesButtonVisible As Boolean = False
    Private _noButtonVisible As Boolean = False

    Private Sub SetVisibility(_alertType As ALERT_TYPE)

        ' All flags are reset first, so each case lists only how it differs from the OK-only
        ' layout; for example, YesNo ends with Yes and No visible and OK and Cancel collapsed.
        _oKButtonVisible = True
        _cancelButtonVisible = False
        _yesButtonVisible = False
        _noButtonVisible = False

        Select Case _alertType
            Case AlertWindow.ALERT_TYPE.Info
                ' No changes
            Case AlertWindow.ALERT_TYPE.OKCancel
                _cancelButtonVisible = True

            Case AlertWindow.ALERT_TYPE.Warning
                _cancelButtonVisible = False

            Case AlertWindow.ALERT_TYPE.YesCancelWarning
                _cancelButtonVisible = True
                _yesButtonVisible = True
                _oKButtonVisible = False

            Case AlertWindow.ALERT_TYPE.YesNo
                _oKButtonVisible = False
                _yesButtonVisible = True
                _noButtonVisible = True
        End Select
    End Sub

    ''' <summary>
    ''' Finds buttons by their XAML names, so a rename in the markup must be matched here; Info,
    ''' Error and YesCancelWarning fall to Case Else.
    ''' </summary>
    Private Sub ApplyFocus(_alertType As ALERT_TYPE)
        Select Case _alertType
            Case AlertWindow.ALERT_TYPE.Warning
                Me.FindName("CancelButton").Focus()
            Case AlertWindow.ALERT_TYPE.YesNo
                Me.FindName("YesButton").Focus()
            Case AlertWindow.ALERT_TYPE.OKCancel
                Me.FindName("OKButton").Focus()
            Case Else
                Me.FindName("OKButton").Focus()
        End Select
    End Sub

    Public ReadOnly Property OKButtonVisible() As Visibility
        Get
            Return If(_oKButtonVisible, Windows.Visibility.Visible, Windows.Visibility.Collapsed)
        End Get
    End Property

    Public ReadOnly Property CancelButtonVisible() As Visibility
        Get
            Return If(_cancelButtonVisible, Windows.Visibility.Visible, Windows.Visibility.Collapsed)
        End Get
    End Property

    Public ReadOnly Property YesButtonVisible() As Visibility
        Get
            Return If(_yesButtonVisible, Windows.Visibility.Visible, Windows.Visibility.Collapsed)
        End Get
    End Property

    Public ReadOnly Property NoButtonVisible() As Visibility
        Get
            Return If(_noButtonVisible, Windows.Visibility.Visible, Windows.Visibility.Collapsed)
        End Get
    End Property

    ''' <summary>
    ''' Sets the result before closing so Returns is True once the constructor returns.
    ''' </summary>
    Private Sub Truthy_Close(sender As Object, e As RoutedEventArgs)
        _returns = True
        Me.Close()
    End Sub

    Private Sub Falsey_Close(sender As Object, e As RoutedEventArgs)
        Me.Close()
    End Sub
End Class
