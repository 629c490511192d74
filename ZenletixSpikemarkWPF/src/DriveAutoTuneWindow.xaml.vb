' Shows a drive's settings for one motor and lets the user start autotune, read or write drive
' parameters, or open a dialog to load a parameter set; every action is delegated to the motor's
' Drive object, which is also the window's binding source. The constructor picks up the drive from
' the motor and disables the Pr1199 controls on hardware that doesn't qualify. Autotune and writes
' are refused while any drive parameter is zero, and the window cannot close while autotune runs.
Imports System.ComponentModel
Imports ZENLETIX.SpikemarkCore
Imports System.Windows

''' <summary>
'''     Interaction logic for DriveAutoTuneWindow.xaml
''' </summary>
Partial Public Class DriveAutoTuneWindow : Inherits Window
    Private _motor As Motor

    Private _drive As Drive

    Public Sub New(motor As Motor)
        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        _motor = motor
        _drive = _motor.Drive

        DataContext = _drive

        ' VB "Not" binds tighter than "Or", and "Or" evaluates both sides, so the Pr1199 controls
        ' stay enabled only for an A-series drive with major hardware version 5 or higher; an
        ' A-series drive at version 4 gets them disabled.
        If Not _drive.IsASeries Or _motor.HardwareInfo.MajorHardwareVersion < 5 Then
            Pr1199Label.IsEnabled = False
            Pr1199DriveValue.IsEnabled = False
            Pr1199DriveValueLabel.IsEnabled = False
            Pr1199UserValue.IsEnabled = False
            Pr1199UserValueLabel.IsEnabled = False
        End If
    End Sub

    Private Sub startAutoTune_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        'clear what was shown earlier
        _drive.AutotuneStatus = ""
        ' The brake warning comes before the zero check, so a user who answers Yes can still be
        ' stopped by the parameter error below.
        Dim result = MessageBox.Show(My.Application.MainWindow, "AutoTune will release brakes. Do not perform with a hanging load. Do you want to proceed?", "Safety Warning", MessageBoxButton.YesNo, MessageBoxImage.Warning)
        If result = MessageBoxResult.No Then
            Return
        End If

        If _drive.AnyParamsZero Then
            MessageBox.Show(My.Application.MainWindow, "Some of your drive values are zero. Please fill all values out", "Parameter Value Error", MessageBoxButton.OK, MessageBoxImage.Error)
            Return
        End If

        _drive.AutoTune()
    End Sub

    ''' <summary>
    ''' Setting Cancel while the drive reports autotune in progress keeps the window open.
    ''' </summary>
    Private Sub DataWindow_Closing(ByVal sender As System.Object, ByVal e As System.ComponentModel.CancelEventArgs)
        If _drive.IsAutoTuning Then
            'disable the close button until autotune is complete
            e.Cancel = True
        End If
    End Sub

    Private Sub WriteParams_Click(sender As Object, e As RoutedEventArgs)
        'parameter write operation is not allowed if any of the following parameters have a value of ZERO
        If _drive.AnyParamsZero Then
            MessageBox.Show(My.Application.MainWindow, "Some of your drive values are zero. Please fill all values out", "Parameter Value Error", MessageBoxButton.OK, MessageBoxImage.Error)
            Return
        End If

        _drive.WriteParameters()
    End Sub

    Private Sub ReadParams_Click(sender As Object, e As RoutedEventArgs)
        _drive.ReadParameters()
    End Sub

    Private Sub LoadParamSet_Click(sender As Object, e As RoutedEventArgs)
        Dim loadParamSetForm As DriveLoadParamSet
        Dim isEV6Hardware As Boolean

        ' Hardware without asymmetric acceleration is treated as EV6, which decides which
        ' parameter set files the dialog lists.
        isEV6Hardware = Not _motor.HardwareInfo.SupportsAsymmetricAcceleration

        loadParamSetForm = New DriveLoadParamSet(_drive, isEV6Hardware) With {
            .Owner = Application.Current.MainWindow,
            .WindowStartupLocation = WindowStartupLocation.CenterOwner
        }

        loadParamSetForm.ShowDialog()

        ' Re-reading after the modal dialog closes refreshes the values bound here with whatever
        ' the dialog loaded into or wrote to the drive.
        _drive.ReadParameters()
    End Sub
End Class
