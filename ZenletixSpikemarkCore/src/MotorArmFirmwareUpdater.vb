Imports ZENLETIX.Logging
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Security.Cryptography
Imports System.Text
Imports System.Threading

''' <summary>
''' Commands the drive to download firmware, serves the file to it over TCP, then restores the
''' drive connection.
''' </summary>
Public Class MotorArmFirmwareUpdater
  Implements IFirmwareUpdater


  ' Constructor
  Public Sub New(motor As Motor, firmwarePath As String)
    _motor = motor
    _firmwarePath = firmwarePath
  End Sub


  Private ReadOnly _motor As Motor
  Private ReadOnly _firmwarePath As String


  ' Transmission const
  Private ReadOnly CHUNK_LEN As Integer = 300
  Private ReadOnly PORT As Integer = 8067


  ' Update
  Public Function Update() As Integer Implements IFirmwareUpdater.Update

    ' Get IP Address
    Dim ipAddress As IPAddress
    Try
      ipAddress = IPAddress.Parse(Show.Instance.SpikemarkIPAddr)
    Catch ex As System.FormatException
      ActivityLog.LogError("Arm Firmware Updater", "Error -1: Spikemark IP address not set")
      Return -1
    End Try  ' Get IP Address - end
    ' The address goes into the command as four separate fields, so a four-part dotted IPv4
    ' string is expected.
    Dim parts() As String = Show.Instance.SpikemarkIPAddr.Split("."c)

    ' Arm Spikemark for firmware download
    Dim updateCmd As String = String.Format("{0},1,{1},{2},{3},{4}" _
                                            , MotorOpcodes.DOWNLOAD_BIN_FILE _
                                            , parts(0) _
                                            , parts(1) _
                                            , parts(2) _
                                            , parts(3))
    ' Sent over the existing drive connection, so it must go before the disconnect below.
    _motor.Connection.IssueRequestNow(updateCmd)
    ActivityLog.LogInfo("Arm Firmware Updater", "Sending command")
    Thread.Sleep(300)

    ' if motor was connected disconnect and then reconnect at the end
    Dim reconnect As Boolean = False
    ' Checked before Disconnect changes the status.
    If _motor.Connection.Status = ConnectionState.Connected Or _motor.Connection.Status = ConnectionState.Connecting Then
      reconnect = True
    End If
    _motor.Connection.Disconnect()

    ' Get hash code and number of chunks to send
    Dim chunkCount As Double = Math.Ceiling(FileLen(_firmwarePath) / CHUNK_LEN)
    ActivityLog.LogInfo("Arm Firmware Updater", String.Format("File {0} has {1} chunks", _firmwarePath, chunkCount))
    Dim hashCode As String = GetHashString()
    ActivityLog.LogInfo("Arm Firmware Updater", String.Format("File {0} is {1}", _firmwarePath, hashCode))

    ' Open TCP port and wait for Spikemark TCP Client to connect
    '**********************************************************
    Dim listener As TcpListener
    listener = New TcpListener(ipAddress, PORT)
    Try
      ' Fails when the address is not one of this machine's interfaces, which is reported as -2.
      listener.Start()
    Catch ex As System.Net.Sockets.SocketException
      ActivityLog.LogError("Arm Firmware Updater", "Error -2: Spikemark IP address incorrect")
      If reconnect Then
        Thread.Sleep(20000)
        _motor.Connection.Connect()
      End If
      Return -2
    End Try

    ' Receive Buffer
    Dim receivebuf(CHUNK_LEN) As Byte
    Dim clientSocket As System.Net.Sockets.Socket = Nothing

    Try
      ' TcpListener.AcceptSocket waits for connection by Spikemark TCP Client
      clientSocket = listener.AcceptSocket()

      ' send first message over socket
      Dim sndString As String = String.Format("{0},{1},", chunkCount, hashCode)
      ' Header is "chunks,hash,", e.g. "4,<64 hex digits>,"; the reply is read but not checked.
      clientSocket.Send(Encoding.ASCII.GetBytes(sndString))
      clientSocket.Receive(receivebuf)
    Catch
      If clientSocket IsNot Nothing Then clientSocket.Close()
      listener.Stop()
      Throw
    End Try

    ' Send File
    Dim firmwareStream As FileStream = Nothing
    Dim result As Integer = 0
    Try
      Dim buffer(CHUNK_LEN - 1) As Byte
      firmwareStream = File.Open(_firmwarePath, FileMode.Open)
      Dim chunkLen As Integer = firmwareStream.Read(buffer, 0, CHUNK_LEN)
      Do While chunkLen > 0
        clientSocket.Send(buffer, chunkLen, SocketFlags.None)
        ' Each chunk waits for the drive's reply before the next one is read, so only one is in
        ' flight.
        clientSocket.Receive(receivebuf)
        chunkLen = firmwareStream.Read(buffer, 0, CHUNK_LEN)
      Loop
      firmwareStream.Close()
    Catch ex As Exception
      ' A send error is logged and reported as -3 once the socket is closed.
      ActivityLog.LogError("Arm Firmware Updater", "Error -3: Error sending file")
      ActivityLog.LogException(ex)
      result = -3
    Finally
      If firmwareStream IsNot Nothing Then firmwareStream.Close()
    End Try

    ' Close and release socket
    clientSocket.Close()
    listener.Stop()

    ' wait until the drive will recover the connection
    If reconnect Then
      Thread.Sleep(20000)
      _motor.Connection.Connect()
    End If

    Return result

  End Function


  ' Hash Code
  Private Function GetHashString() As String

    Try
      ' Open and read file
      Dim Hasher As New SHA256Managed
      Dim fileBytes As Byte()
      fileBytes = File.ReadAllBytes(_firmwarePath)

      ' Compute Hash
      Dim HashedBytes As Byte() = Hasher.ComputeHash(fileBytes)

      ' Convert bytes to char string and return
      Dim hashBuilder As New StringBuilder(HashedBytes.Length * 2)
      For i As Integer = 0 To (HashedBytes.Length - 1)
        hashBuilder.Append(HashedBytes(i).ToString("X2"))
      Next
      ' Two hex digits per byte, then lowercased: 32 hash bytes give 64 characters.
      Return hashBuilder.ToString().ToLower()
    Catch ex As Exception
      ActivityLog.LogError("Arm Firmware Updater", "Hash error")
      ActivityLog.LogException(ex)
    End Try

    ' Reached only when reading or hashing the file failed.
    Return ""
  End Function

End Class
