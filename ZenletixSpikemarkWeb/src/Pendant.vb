Imports System.ComponentModel
Imports System.IO
Imports System.Text.RegularExpressions
Imports Zenletix.SpikemarkCore
Imports Zenletix.SpikemarkCore.CueLinks
Imports Renci.SshNet
Imports Renci.SshNet.Common

''' <summary>
''' Holds the state of a handheld pendant, meaning its selected stagehand and spike, mode strings,
''' motion permission and reported firmware version, and acts on that state. The GetSelected
''' functions turn the stored string ids into Guids and look them up in Show.Instance.Stagehands. A
''' watchdog timeout stops all motion. The shared Reboot, Shutdown, GetRemoteLog and UpdateFirmware
''' subs have the DoWork handler signature: they take the pendant address from e.Argument, work over
''' SSH and report a message through e.Result. UpdateFirmware compares
''' WebServer.Instance.Pendant.Version with the release that LatestFirmware picks before it uploads
''' anything.
''' </summary>
Public Class Pendant
    Implements INotifyPropertyChanged

    Private Const IPREGEX = "^(?:(?:25[0-5]|2[0-4][0-9]|[01]?[0-9][0-9]?)\.){3}(?:25[0-5]|2[0-4][0-9]|[01]?[0-9][0-9]?)$"
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    ''' <summary>
    ''' The event is shared because UpdateFirmware is shared; each progress step passes its text as
    ''' the sender argument, with empty EventArgs.
    ''' </summary>
    Public Shared Event PendantFirmwareProgress As EventHandler
    Private _enabled As Boolean
    Private _penIP As String
    ''' <summary>
    ''' This field has no declared type and is built from IPREGEX in the constructor, so the IsMatch
    ''' call on it is late bound.
    ''' </summary>
    Private ReadOnly _pattern

    'Pendant Storage Variables
    Private _selectedStagehand As String = ""
    ''' <summary>
    ''' Holds a spike Guid as text, or "0" for none, which is the form GetSelectedSpike reads.
    ''' </summary>
    Private _SelectedSpike As String
    Private _RunMode As String
    Private _JogMode As String
    Private _SpikeMode As String
    Private _MotionAllowed As Boolean
    Private _Watchdog As HtrWatchdog
    Private _Version As String
    ''' <summary>
    ''' Holds the selected stagehand id as text. "0" means none, a Guid string selects a motor or
    ''' group, and a Guid with one extra trailing character selects an Fx. Only this setter,
    ''' PendantIP and Enabled raise PropertyChanged; the mode setters below change their values
    ''' silently.
    ''' </summary>
    Public Property SelectedStageHand As String
        Get
            Return _selectedStagehand

        End Get
        Set(ByVal value As String)
            If value <> _selectedStagehand Then
                _selectedStagehand = value
                NotifyPropertyChanged("SelectedStageHand")
            End If
        End Set
    End Property
    Public Property SelectedSpike() As String
        Get
            Return _SelectedSpike
        End Get
        Set(ByVal value As String)
            _SelectedSpike = value
        End Set
    End Property
    Public Property RunMode() As String
        Get
            Return _RunMode
        End Get
        Set(ByVal value As String)
            _RunMode = value
        End Set
    End Property
    Public Property JogMode() As String
        Get
            Return _JogMode
        End Get
        Set(ByVal value As String)
            _JogMode = value
        End Set
    End Property
    Public Property SpikeMode() As String
        Get
            Return _SpikeMode
        End Get
        Set(ByVal value As String)
            _SpikeMode = value
        End Set
    End Property
    Public Property MotionAllowed() As Boolean
        Get
            Return _MotionAllowed
        End Get
        Set(ByVal value As Boolean)
            _MotionAllowed = value
        End Set
    End Property
    ''' <summary>
    ''' The HtrWatchdogTimeout handler is attached in the constructor to the watchdog created there,
    ''' not to one assigned later through this setter.
    ''' </summary>
    Public Property Watchdog() As HtrWatchdog
        Get
            Return _Watchdog
        End Get
        Set(ByVal value As HtrWatchdog)
            _Watchdog = value
        End Set
    End Property

    ''' <summary>
    ''' The constructor sets "-2", and UpdateFirmware treats "-2" and "-1" as not connected; any
    ''' other value must parse as an Integer there.
    ''' </summary>
    Public Property Version As String
        Get
            Return _Version
        End Get
        Set(value As String)
            _Version = value
        End Set
    End Property

    ''' <summary>
    ''' Resolved once from the current working directory when the type initialises; each child
    ''' folder is one firmware release.
    ''' </summary>
    Public Shared ReadOnly BASE_DIRECTORY As Object = IO.Path.Combine(My.Computer.FileSystem.CurrentDirectory, "Spikemark Firmware", "Pendant")
    ''' <summary>
    ''' The pendant's home directory, which receives the uploaded firmware tree and the log archive.
    ''' </summary>
    Public Shared ReadOnly REMOTE_BASE As String = "/home/pi"

    ''' <summary>
    ''' Returns the full path of the release folder whose name has the highest integer after its
    ''' last "-", or an empty string when there are no folders or the base folder is missing. For
    ''' example, with "...-3" and "...-12" the keys are 3 and 12, so "...-12" wins; a name ending in
    ''' "-beta" gets key -1. The disk is read again on every call.
    ''' </summary>
    Public Shared ReadOnly Property LatestFirmware As String
        Get
            Try
                Dim versionDirectories = IO.Directory.EnumerateDirectories(BASE_DIRECTORY)
                Dim versions() = versionDirectories.ToArray

                Dim highestVersion As String


                If versions.Count = 0 Then
                    highestVersion = String.Empty
                ElseIf versions.Count = 1 Then
                    highestVersion = versions(0)
                Else
                    ' Sorting on the parsed integer rather than the text puts "10" after "9";
                    ' OrderBy is stable, so among equal keys the last one enumerated is chosen.
                    highestVersion = versionDirectories.OrderBy(Function(name)
                                                                    Dim revision = name.Split("-"c).Last()
                                                                    If Integer.TryParse(revision, Nothing) Then
                                                                        Return Integer.Parse(revision)
                                                                    Else
                                                                        Return -1
                                                                    End If
                                                                End Function).Last
                End If

                ActivityLog.Instance.AddLogItem(New LogItem("Pendant", "Firmware versions " & highestVersion, TraceEventType.Information))
                Return highestVersion
            Catch ex As IO.DirectoryNotFoundException
                ActivityLog.Instance.LogException(ex)
                Return String.Empty
            End Try
        End Get
    End Property


    Public Property PendantIP As String
        Get

            Return _penIP
        End Get

        Set(value As String)
            ' A null value, an unchanged value, or anything that is not an IPv4 address is ignored
            ' and the old address is kept. Only a real change marks the show dirty and notifies
            ' listeners.
            If value Is Nothing OrElse value = _penIP Then Exit Property
            If Not _pattern.IsMatch(value) Then
                Exit Property
            End If
            _penIP = value
            Show.Instance.IsDirty = True
            NotifyPropertyChanged("PendantIP")
        End Set
    End Property

    Public Property Enabled As Boolean
        Get
            Return _enabled
        End Get
        Set(value As Boolean)
            If value <> _enabled Then
                _enabled = value
                NotifyPropertyChanged("Enabled")
            End If
        End Set
    End Property
    ''' <summary>
    ''' _pattern must be built before PendantIP is assigned below, because that setter calls
    ''' _pattern.IsMatch.
    ''' </summary>
    Sub New(Optional myTimeout As Integer = 1000)

        _pattern = New Regex(IPREGEX)
        SelectedStageHand = "0"
        SelectedSpike = "0"
        RunMode = "spike"
        JogMode = "paddle"
        SpikeMode = "run"
        MotionAllowed = False
        PendantIP = "192.168.10.250"
        ' This writes the field directly, so no PropertyChanged event is raised during
        ' construction.
        _enabled = False
        Version = "-2"
        Me.Watchdog = New HtrWatchdog(myTimeout)
        AddHandler Me.Watchdog.HtrWatchdogTimeout, AddressOf HtrTimeOut
    End Sub

    ''' <summary>
    ''' Revokes pendant motion, soft-stops every stagehand in the show and puts each Motor back into
    ''' auto mode.
    ''' </summary>
    Public Sub StopMotion()
        MotionAllowed = False

        ' The flag is switched off and back on so its setter sees a change while the final value
        ' stays true; when it is already off it is left alone.
        If SharedGlobalCueLink.Instance.AllLinksEnabled Then
            SharedGlobalCueLink.Instance.AllLinksEnabled = False
            SharedGlobalCueLink.Instance.AllLinksEnabled = True
        End If

        For Each st In Show.Instance.Stagehands
            st.SoftStop()
            ' Only stagehands that are Motors get SetAutoMode; the others are only soft-stopped.
            Dim m = TryCast(st, Motor)
            If m IsNot Nothing Then
                m.SetAutoMode()
            End If
        Next
    End Sub
    ''' <summary>
    ''' Runs when the watchdog fires and stops motion before it logs the timeout.
    ''' </summary>
    Private Sub HtrTimeOut(sender As HtrWatchdog)
        StopMotion()
        ActivityLog.Instance.AddLogItem(New LogItem(Me, "Pendant HTR Timeout", TraceEventType.Information))
    End Sub
    Private Sub NotifyPropertyChanged(propName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
    End Sub

    Public Overrides Function ToString() As String
        Return "Pendant: Selected Staghand Info"
    End Function
    ''' <summary>
    ''' Returns Nothing for "0", for text that is not a Guid (including an Fx id with its extra
    ''' character), for an unknown id, or for a stagehand that is not a Motor.
    ''' </summary>
    Public Function GetSelectedMotor() As Motor
        If SelectedStageHand = "0" Then
            Return Nothing
        End If

        Dim selectedMotorId As Guid
        Try
            selectedMotorId = New Guid(SelectedStageHand)
        Catch ex As FormatException
            Return Nothing
        End Try


        Return TryCast(Show.Instance.Stagehands.GetById(selectedMotorId), Motor)
    End Function
    Public Function GetSelectedMotorGroup() As MotorGroup

        If SelectedStageHand = "0" Then
            Return Nothing
        End If
        Dim selectedMotorGroupId As Guid
        Try
            selectedMotorGroupId = New Guid(SelectedStageHand)
        Catch ex As FormatException
            Return Nothing
        End Try

        Return TryCast(Show.Instance.Stagehands.GetById(selectedMotorGroupId), MotorGroup)
    End Function
    Public Function GetSelectedFx() As Fx
        If SelectedStageHand = "0" Then
            Return Nothing
        End If
        Dim selectedFxID As Guid
        Try
            ' Fx ids carry one extra trailing character that is dropped before parsing, so a
            ' 37-character value becomes a 36-character Guid. An empty value makes Substring throw
            ' ArgumentOutOfRangeException, which this Catch does not handle.
            selectedFxID = New Guid(SelectedStageHand.Substring(0, SelectedStageHand.Length - 1))
        Catch ex As FormatException
            Return Nothing
        End Try
        Return TryCast(Show.Instance.Stagehands.GetById(selectedFxID), Fx)
    End Function
    ''' <summary>
    ''' Tries the whole string as a Guid and falls back to dropping the last character; the fallback
    ''' parse is not guarded, so its FormatException reaches the caller.
    ''' </summary>
    Public Function GetSelectedStagehand() As Stagehand

        If SelectedStageHand = "0" Then
            Return Nothing
        End If
        Dim selected_id As Guid
        Try
            selected_id = New Guid(SelectedStageHand)
        Catch ex As FormatException
            selected_id = New Guid(SelectedStageHand.Substring(0, SelectedStageHand.Length - 1))
        End Try

        Return Show.Instance.Stagehands.GetById(selected_id)
    End Function
    ''' <summary>
    ''' A spike is only found through the selected motor, so selecting a group or an Fx gives
    ''' Nothing.
    ''' </summary>
    Public Function GetSelectedSpike() As Spikes.Spike

        If SelectedSpike = "0" Then
            Return Nothing
        End If

        Dim selectedMotor = GetSelectedMotor()

        If selectedMotor Is Nothing Then Return Nothing

        ' This parse is not guarded; any SelectedSpike value other than "0" that is not a Guid
        ' throws FormatException.
        Dim selectedSpikeId As New Guid(SelectedSpike)

        Return selectedMotor.GetSpikeByID(selectedSpikeId)
    End Function
    ''' <summary>
    ''' Connects on port 22 and runs the reboot command. e.Result is "Rebooting now." unless stderr
    ''' text or an exception message replaces it. Socket errors are only reported, while other
    ''' exceptions are also logged.
    ''' </summary>
    Public Shared Sub Reboot(sender As Object, e As System.ComponentModel.DoWorkEventArgs)
        Dim pendantIP = e.Argument.ToString()
        Dim errorString = ""
        Try

            Dim ci = New ConnectionInfo(pendantIP, 22, "pi", New PasswordAuthenticationMethod("pi", "raspberry"))
            Using client = New SshClient(ci)

                AddHandler client.HostKeyReceived, Sub(sshSender, sshE) sshE.CanTrust = True

                client.Connect()

                Dim command = client.RunCommand("sudo reboot")
                If command.Error <> "" Then
                    errorString = command.Error
                End If

                client.Disconnect()
            End Using
        Catch ex As System.Net.Sockets.SocketException
            errorString = ex.Message
        Catch ex As Exception
            ActivityLog.Instance.LogException(ex)
            errorString = ex.Message
        End Try


        e.Result = If(errorString = "", "Rebooting now.", errorString)
    End Sub
    ''' <summary>
    ''' Works the same way as Reboot but halts the pendant, and reports "Shutting down now." on
    ''' success.
    ''' </summary>
    Public Shared Sub Shutdown(sender As Object, e As System.ComponentModel.DoWorkEventArgs)
        Dim pendantIP = e.Argument.ToString()
        Dim errorString = ""
        Try

            Dim ci = New ConnectionInfo(pendantIP, 22, "pi", New PasswordAuthenticationMethod("pi", "raspberry"))
            Using client = New SshClient(ci)

                AddHandler client.HostKeyReceived, Sub(sshSender, sshE) sshE.CanTrust = True

                client.Connect()

                Dim command = client.RunCommand("sudo shutdown -h now")
                If command.Error <> "" Then
                    errorString = command.Error
                End If

                client.Disconnect()
            End Using
        Catch ex As System.Net.Sockets.SocketException
            errorString = ex.Message
        Catch ex As Exception
            ActivityLog.Instance.LogException(ex)
            errorString = ex.Message
        End Try


        e.Result = If(errorString = "", "Shutting down now.", errorString)
    End Sub
    ''' <summary>
    ''' Archives the pendant's log folder as tar.gz in the remote home directory, then downloads it
    ''' to a desktop file named with the current time in MM_dd_yyyy_H_mm_ss form. e.Result is empty
    ''' on success or holds the exception message. The local file is created before the Try, so an
    ''' error creating it is not caught here.
    ''' </summary>
    Public Shared Sub GetRemoteLog(sender As Object, e As System.ComponentModel.DoWorkEventArgs)
        Dim pendantIP As String = e.Argument.ToString()
        Dim ci = New ConnectionInfo(pendantIP, 22, "pi", New PasswordAuthenticationMethod("pi", "raspberry"))

        Dim localPath = String.Format("{0}\{1}.pendant_logs.tar.gz", Environment.GetFolderPath(Environment.SpecialFolder.Desktop), DateTime.Now.ToString("MM_dd_yyyy_H_mm_ss"))
        Dim localFile = New IO.FileStream(localPath, IO.FileMode.Create)

        Try

            Using sftp = New SftpClient(ci)
                Using client = New SshClient(ci)

                    AddHandler client.HostKeyReceived, Sub(sshSender, sshE) sshE.CanTrust = True

                    AddHandler sftp.HostKeyReceived, Sub(sftpSender, sftpE) sftpE.CanTrust = True

                    client.Connect()
                    sftp.Connect()

                    Dim remoteDir = String.Format("{0}/SpikemarkPendant/Logs", REMOTE_BASE)

                    ' The archive name is relative, and the download below fetches it from
                    ' REMOTE_BASE, so the command must start in that directory.
                    client.RunCommand(String.Concat("tar -zcf pendant_logs.tar.gz ", remoteDir))
                    sftp.DownloadFile(String.Concat(REMOTE_BASE, "/pendant_logs.tar.gz"), localFile)
                End Using
            End Using
            localFile.Close()

            e.Result = ""
        Catch ex As Exception
            localFile.Close()
            e.Result = ex.Message
        End Try
    End Sub
    Public Shared Sub UpdateFirmware(sender As Object, e As System.ComponentModel.DoWorkEventArgs)
        ' Requests a fresh pendant version; the 200 ms pause leaves time before Version is read
        ' below.
        MotorServices.GetPendantVersion()
        Threading.Thread.Sleep(200)

        Dim pendantIP = e.Argument.ToString()
        Dim ci = New ConnectionInfo(pendantIP, 22, "pi", New PasswordAuthenticationMethod("pi", "raspberry"))
        Dim res As String = ""
        Try

            Dim updateVersion = LatestFirmware
            ' Is compares references, which works here because LatestFirmware returns the
            ' String.Empty instance itself.
            If updateVersion Is String.Empty Then
                e.Result = "Pendant firmware directory not found."
                Exit Sub
            Else
                ' Takes the second "-" field of the folder name, so "Pendant-7" gives "7". A name
                ' with more dashes gives its second field, not the last field that LatestFirmware
                ' sorted on.
                updateVersion = IO.Path.GetFileName(updateVersion).Split("-"c)(1)
            End If
            ' Versions "-1" and "-2" count as not connected. A version equal to or above the
            ' release is up to date, and one more than a single step behind is refused. For
            ' example, with release 7, pendant version 6 proceeds, while version 5 is refused
            ' because 5 < 7 - 1.
            If WebServer.Instance.Pendant.Version = "-1" Or
                WebServer.Instance.Pendant.Version = "-2" Then
                e.Result = "Your Pendant doesn't appear to be connected. Please connect and try again."
                Exit Sub
            ElseIf Integer.Parse(WebServer.Instance.Pendant.Version) >= Integer.Parse(updateVersion) Then
                e.Result = "Your firmware is all up to date"
                Exit Sub
            ElseIf Integer.Parse(WebServer.Instance.Pendant.Version) < Integer.Parse(updateVersion) - 1 Then
                e.Result = "You can't skip firmware updates. Please do the previous ones first. Your Version " + WebServer.Instance.Pendant.Version + " Update Version " + updateVersion
                Exit Sub
            End If
            Using sftp = New SftpClient(ci)
                Using client = New SshClient(ci)

                    AddHandler client.HostKeyReceived, Sub(sshSender, sshE) sshE.CanTrust = True

                    AddHandler sftp.HostKeyReceived, Sub(sftpSender, sftpE) sftpE.CanTrust = True

                    client.Connect()
                    sftp.Connect()

                    RaiseEvent PendantFirmwareProgress("Connected to pendant", New EventArgs())
                    'Remove old directories
                    RaiseEvent PendantFirmwareProgress("Removing old directories", New EventArgs())
                    ' Clears a staging folder left by an earlier attempt; the path is relative to
                    ' the session's starting directory.
                    client.RunCommand("rm -rf SpikemarkPendant_New/")


                    'Create base directory
                    RaiseEvent PendantFirmwareProgress("Creating remote base directory", New EventArgs())

                    'Create subdirectories
                    RaiseEvent PendantFirmwareProgress("Creating remote sub directories", New EventArgs())
                    ' The local release path serves as the split separator, so what follows it in
                    ' each local path is that path's relative part.
                    Dim remoteBase As String() = {LatestFirmware}

                    For Each path As String In IO.Directory.GetDirectories(LatestFirmware, "*.*", SearchOption.AllDirectories)
                        ' For example, "<release>\sub\lib" splits to "\sub\lib", then to {"",
                        ' "sub", "lib"}, and joins as "/sub/lib", giving REMOTE_BASE & "/sub/lib".
                        Dim dirParts As String() = path.Split(remoteBase, StringSplitOptions.None)(1).Split("\"c)
                        Dim remotePath As String = String.Concat(REMOTE_BASE, String.Join("/", dirParts))
                        sftp.CreateDirectory(remotePath)
                    Next

                    'Create files
                    RaiseEvent PendantFirmwareProgress("Creating remote files", New EventArgs())

                    ' Files use the same local-to-remote mapping as directories, and each one is
                    ' streamed up from a read-only handle.
                    For Each path As String In (IO.Directory.GetFiles(LatestFirmware, "*.*", SearchOption.AllDirectories)).ToArray()
                        Dim dirParts As String() = path.Split(remoteBase, StringSplitOptions.None)(1).Split("\"c)
                        Dim remotePath As String = String.Concat(REMOTE_BASE, String.Join("/", dirParts))
                        Using f = New IO.FileStream(path, IO.FileMode.Open, IO.FileAccess.Read)
                            sftp.UploadFile(f, remotePath)
                        End Using

                    Next

                    'Run update
                    RaiseEvent PendantFirmwareProgress("Executing upgrade", New EventArgs())
                    ' In SSH.NET each RunCommand runs on its own channel, so this cd does not
                    ' carry over to the next command.
                    client.RunCommand("cd /home/pi")
                    Dim command = client.RunCommand("python3 upgrade_pendant.py")
                    ' Any stderr output counts as failure: it is logged, then thrown so that the
                    ' Catch puts the text into e.Result.
                    If command.Error <> "" Then

                        ActivityLog.Instance.AddLogItem(New LogItem("Pendant Firmware Update", command.Error, TraceEventType.[Error]))
                        Throw New Exception(command.Error)
                    Else
                        'Successful update
                        Dim output = command.Result.Split(vbLf)
                        ' Output ends with a newline, so the last split element is empty and the
                        ' second to last holds the final printed line. For example, "...\nPendant
                        ' upgrade was successfully completed\n" yields that message at Count - 2.
                        ActivityLog.Instance.AddLogItem(New LogItem("Pendant Firmware Update", output(output.Count - 2), TraceEventType.Information))
                        If output(output.Count - 2).Trim <> "Pendant upgrade was successfully completed" Then
                            RaiseEvent PendantFirmwareProgress("Upgrade failed attempting to rollback.", New EventArgs())
                            ' This message is set before the rollback runs and is replaced only if
                            ' the rollback's final line does not report success.
                            res = "Upgrade failed. Rollback successful."
                            output = client.RunCommand("python3 rollback_pendant.py").Result.Split(vbLf)

                            If output(output.Count - 2).Trim <> "Pendant rollback was successfully completed" Then
                                RaiseEvent PendantFirmwareProgress("Rollback failed", New EventArgs())
                                res = "Upgrade failed. Rollback failed."
                            End If

                        End If
                    End If
                End Using
            End Using

            ' An empty result means the upgrade reported success.
            e.Result = res
        Catch ex As Exception
            ActivityLog.Instance.LogException(ex)
            e.Result = ex.Message
        End Try
    End Sub
End Class
