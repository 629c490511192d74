' Runs a login form that halts motion while it is open. Construction disconnects the Showstopper
' network, remembers whether it was set to stay connected, and issues a soft stop; closing
' reconnects only in that case. After a successful login, the form either enables or disables
' authorization, or else grants admin rights. A refused authorization change reports missing
' privileges and keeps the form open.
Imports System.Windows.Forms
Imports Zenletix.SpikemarkCore

''' <summary>
''' Interaction logic for LogIn.xaml
''' </summary>
Public Class LogIn
    Private _authorization As SpikemarkCore.Authorization
    Private _disableAuth As Boolean
    Private _wasConnected As Boolean = False

    Public Sub New(disableAuth As Boolean)
        InitializeComponent()

        ' Bindings use the shared Authorization instance, while login calls go through the
        ' separate instance created below.
        DataContext = SpikemarkCore.Authorization.Instance
        DisableMotion()
        _disableAuth = disableAuth

        _authorization = New SpikemarkCore.Authorization()

        UserNameTxtBx.Focus()
    End Sub

    Private Sub LoginBtn_Click(sender As Object, e As RoutedEventArgs)
        ErrorTxt.Text = ""
        Dim username As String = UserNameTxtBx.Text
        Dim password As String = PasswordTxtBx.Password

        Dim errorMessage As String = _authorization.LogIn(username, password)
        ' A result other than Nothing is the error text, and the form stays open for another
        ' attempt.
        If errorMessage IsNot Nothing Then
            ErrorTxt.Text = errorMessage
            Return
        End If

        ' Or evaluates both calls, so DisableAuthorization runs even when EnableAuthorization
        ' succeeded.
        If _authorization.EnableAuthorization() Or _authorization.DisableAuthorization(_disableAuth) Then
            Me.Close()
            Exit Sub
        ElseIf _authorization.NotAllowedToEnableDisableAuthorization() Then
            ErrorTxt.Text = "You must have administrative privileges to change authentication settings."
            Return
        End If

        _authorization.SetAdmin()
        Me.Close()
    End Sub
    Private Sub Cancel_Click(sender As Object, e As RoutedEventArgs)
        'reset Show Instance RunOnlyMode to false
        SpikemarkCore.Show.Instance.RunOnlyMode = False

        Me.Close()
    End Sub

    Private Sub DisableMotion()
        ' The flag is read before Disconnect so that the closing handler knows whether to
        ' reconnect.
        If SpikemarkCore.Show.Instance.ShowstopperNet.KeepConnected Then
            _wasConnected = True
        End If
        SpikemarkCore.Show.Instance.ShowstopperNet.Disconnect()

        Dim softStop As New Commands.CueCommands.SoftStopCommand(SpikemarkCore.Show.Instance.Stagehands, SpikemarkCore.Show.Instance.PlaybackManager)
        If softStop.CanExecute(Nothing) Then
            softStop.Execute(Nothing)
        End If

    End Sub

    Public Overrides Function ToString() As String
        Return "Log on form"
    End Function

    ''' <summary>
    ''' Runs on every close, including login and cancel, and restores the connection only if it was
    ''' kept before.
    ''' </summary>
    Private Sub LogIn_OnClosing(sender As Object, e As System.ComponentModel.CancelEventArgs)
        If _wasConnected Then
            SpikemarkCore.Show.Instance.ShowstopperNet.Connect()
        End If
    End Sub
End Class
