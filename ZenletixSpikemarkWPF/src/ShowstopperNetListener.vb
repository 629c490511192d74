Imports System.Windows
Imports Zenletix.SpikemarkCore.ShowstopperNet
Imports Zenletix.SpikemarkWPF.Commands.CueCommands
Imports ZENLETIX.Logging.ActivityLog

''' <summary>
''' The listener that receives messages from the Showstopper Net
''' and sends them to Spikemark
''' </summary>
Public Class ShowstopperNetListener
    Implements IShowstopperNetListener


#Region " Fields "

    ''' <summary>
    ''' JogButtonDown sets this and JogPaddleChange reads it, so only the first paddle change after
    ''' the jog button goes down starts a jog; later changes only adjust speed.
    ''' </summary>
    Private _jogButtonWasPressed As Object = False
    Private _cueCommands As CueCommands
#End Region

#Region " Properties "

    ''' <summary>
    ''' Set to True only while an HTR sender's deadman button is held; GoButtonDown checks it only
    ''' for HTR senders.
    ''' </summary>
    Private _canRunCue As Boolean

#End Region

#Region " Constructor "

    Public Sub New(ByVal cueCommands As CueCommands)
        _cueCommands = cueCommands
    End Sub

#End Region

#Region " IShowstopperNetListener "

    Public ReadOnly Property CanRunCue As Boolean Implements IShowstopperNetListener.CanRunCue
        Get
            Return _canRunCue
        End Get
    End Property

    Public Sub GoButtonDown(ByVal sender As ShowstopperNet) Implements IShowstopperNetListener.GoButtonDown
        ' An HTR sender needs the deadman held as well as RunCueCmd allowing execution; other
        ' senders need only the command check.
        If sender.IsHTR Then
            If CanRunCue AndAlso _cueCommands.RunCueCmd.CanExecute(Nothing) Then
                _cueCommands.RunCueCmd.Execute(Nothing)
            End If
        Else
            If _cueCommands.RunCueCmd.CanExecute(Nothing) Then
                _cueCommands.RunCueCmd.Execute(Nothing)
            End If
        End If
        ' Logged whether or not a cue actually ran.
        LogInfo(Me, "Consolette go button pressed.")
    End Sub

    Public Sub NextButtonDown(ByVal sender As ShowstopperNet) Implements IShowstopperNetListener.NextButtonDown
        If _cueCommands.NextCueCmd.CanExecute(Nothing) Then
            _cueCommands.NextCueCmd.Execute(Nothing)
        End If
        LogInfo(Me, "Next cue pressed.")
    End Sub

    Public Sub PrevButtonDown(ByVal sender As ShowstopperNet) Implements IShowstopperNetListener.PrevButtonDown
        If _cueCommands.PrevCueCmd.CanExecute(Nothing) Then
            _cueCommands.PrevCueCmd.Execute(Nothing)
        End If
        LogInfo(Me, "Previous cue pressed.")
    End Sub

    Public Sub JumpButtonDown(ByVal sender As ShowstopperNet) Implements IShowstopperNetListener.JumpButtonDown
        If _cueCommands.JumpToCueCmd.CanExecute(Nothing) AndAlso Application.Current IsNot Nothing Then
            ' Unlike the other buttons, the jump is queued on the UI dispatcher rather than run
            ' inline, and Execute is called with Nothing; with no current Application, nothing is
            ' queued.
            Application.Current.Dispatcher.BeginInvoke(System.Windows.Threading.DispatcherPriority.Normal, New JumpToCueDelegate(AddressOf _cueCommands.JumpToCueCmd.Execute), Nothing)
        End If
        LogInfo(Me, "Jump cue pressed.")
    End Sub

    Public Sub DeadmanButtonDown(ByVal sender As ShowstopperNet) Implements IShowstopperNetListener.DeadmanButtonDown
        ' On an HTR sender a press arms cue running; on other senders a press triggers a soft stop
        ' through StopMotion.
        If sender.IsHTR Then
            _canRunCue = True
            LogInfo(Me, "HTR pressed.")
        Else
            'Deadman Up on the Showstopper is a soft stop.
            StopMotion(sender)
            LogInfo(Me, "Soft stop pressed.")
        End If
    End Sub

    Public Sub DeadmanButtonUp(ByVal sender As ShowstopperNet) Implements IShowstopperNetListener.DeadmanButtonUp
        ' Releasing the HTR deadman disarms cue running and stops motion; for other senders the
        ' release changes nothing.
        If sender.IsHTR Then
            _canRunCue = False
            StopMotion(sender)
            LogInfo(Me, "HTR released.")
        End If
        'no-op: handled in DeadmanButtonDown handler
    End Sub

    Public Sub JogButtonDown(ByVal sender As ShowstopperNet) Implements IShowstopperNetListener.JogButtonDown
        _jogButtonWasPressed = True
        ' PrepJog only prepares the jog; it starts on the next paddle change.
        sender.JogManager.PrepJog()
        LogInfo(Me, "Jog button down.")
    End Sub

    Public Sub JogButtonUp(ByVal sender As ShowstopperNet) Implements IShowstopperNetListener.JogButtonUp
        sender.JogManager.EndJog()
        _jogButtonWasPressed = False
        LogInfo(Me, "Jog button up.")
    End Sub

    Public Function JogPaddleChange(ByVal sender As ShowstopperNet, ByVal newSpeed As Integer) As Integer Implements IShowstopperNetListener.JogPaddleChange
        ' Example: jog button down, then paddle to 30 calls StartJog(30), clears the flag and
        ' returns ChangeJogSpeed(30); a next move to 50 calls only ChangeJogSpeed(50).
        If _jogButtonWasPressed Then
            sender.JogManager.StartJog(newSpeed)
            _jogButtonWasPressed = False
        End If
        Return sender.JogManager.ChangeJogSpeed(newSpeed)
    End Function

    Public Sub JogPositionChange(ByVal sender As ShowstopperNet, ByVal position As Double) Implements IShowstopperNetListener.JogPositionChange
        sender.JogManager.IncrementJogPosition(position, 700)
    End Sub

    ''' <summary>
    ''' Handles the case when the watchdog expires.
    ''' </summary>
    Public Sub WatchdogTimeout(ByVal sender As ShowstopperNet) Implements IShowstopperNetListener.WatchdogTimeout
        ' Motion is stopped through the same StopMotion path used for a soft stop.
        StopMotion(sender)
        LogInfo(Me, "Watchdog timeout, stopped motion.")
    End Sub

    Public Sub Disconnected(ByVal sender As ShowstopperNet) Implements IShowstopperNetListener.Disconnected
        StopMotion(sender)
        ' A lost connection is handled the same way as a watchdog timeout.
        LogInfo(Me, "Connection lost, stopped motion.")
    End Sub

#End Region

#Region " Methods "

    Private Sub StopMotion(ByVal showstopperNet As ShowstopperNet)
        ' The soft stop runs only if the command allows it, but EndJog runs regardless, so an
        ' active jog ends even when SoftStopCmd cannot execute.
        If _cueCommands.SoftStopCmd.CanExecute(Nothing) Then
            _cueCommands.SoftStopCmd.Execute(Nothing)
        End If
        showstopperNet.JogManager.EndJog()
    End Sub

    Public Overrides Function ToString() As String
        Return "ShowstopperNet Listener"
    End Function

#End Region

#Region " Delegates "

    ''' <summary>
    ''' Its signature matches Execute(Object), so JumpButtonDown can pass JumpToCueCmd.Execute to
    ''' Dispatcher.BeginInvoke.
    ''' </summary>
    Public Delegate Sub JumpToCueDelegate(ByVal obj As Object)

#End Region

End Class
