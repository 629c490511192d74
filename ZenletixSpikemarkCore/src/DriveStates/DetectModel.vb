' Identifies the drive series by reading the A800 model-number and capacity registers in turn, two
' characters per register, and appending the printable ones to the model text. After thirteen
' positive replies the drive is taken as A800. If a register keeps failing, the last try switches
' to the motor-poles register, and that reply or its absence decides between A800, A700 and D700.
' Both paths mark the drive Detected and move to ReadFaultHistory, with _cmd as the cursor that
' GenerateRequests reads and the response handlers advance.
Imports System.Text
Imports System.Diagnostics
Imports Zenletix.SpikemarkCore.DriveStates

Namespace DriveStates

    Public Class DetectModel
        Inherits DriveState

        ''' <summary>
        ''' The number of positive model-register replies that still makes DetermineDriveModel
        ''' choose A800 after falling back to the poles read.
        ''' </summary>
        Private Const A800_MIN_CHARS_COUNT As Integer = 3

        ''' <summary>
        ''' The _cmd value for the poles read. It sits outside 0 to 12, so the two paths never
        ''' overlap.
        ''' </summary>
        Private Const LAST_COMMAND_TO_SEND As Integer = 47

        Private _a800Model As String = ""
        Private _cmd As Integer = 0
        Private _lastChar As Char = vbNullChar
        Private _a800ModelCharsCount As Integer = 0

        Public Sub New(ByVal drive As Drive, ByVal maxDriveRetries As Integer)
            MyBase.New(drive, maxDriveRetries)
        End Sub

        Public Overrides Sub GenerateRequests()
            Dim driveProperty As String
            MyBase.GenerateRequests()

            ' _cmd values 0 to 12 each select one register and 47 selects the poles register. No
            ' other value is reached, because ParseA800Model transitions once _cmd passes 12.
            Select Case _cmd
                Case 0
                    driveProperty = MitsubishiModbusOffsetsA800.MODELNUMBER_CHARS_1_2
                Case 1
                    driveProperty = MitsubishiModbusOffsetsA800.MODELNUMBER_CHARS_3_4
                Case 2
                    driveProperty = MitsubishiModbusOffsetsA800.MODELNUMBER_CHARS_5_6
                Case 3
                    driveProperty = MitsubishiModbusOffsetsA800.MODELNUMBER_CHARS_7_8
                Case 4
                    driveProperty = MitsubishiModbusOffsetsA800.MODELNUMBER_CHARS_9_10
                Case 5
                    driveProperty = MitsubishiModbusOffsetsA800.MODELNUMBER_CHARS_11_12
                Case 6
                    driveProperty = MitsubishiModbusOffsetsA800.MODELNUMBER_13_14
                Case 7
                    driveProperty = MitsubishiModbusOffsetsA800.MODELNUMBER_15_16
                Case 8
                    driveProperty = MitsubishiModbusOffsetsA800.MODELNUMBER_17_18
                Case 9
                    driveProperty = MitsubishiModbusOffsetsA800.MODELNUMBER_19_20
                Case 10
                    driveProperty = MitsubishiModbusOffsetsA800.CAPACITY_CHARS_1_2
                Case 11
                    driveProperty = MitsubishiModbusOffsetsA800.CAPACITY_CHARS_3_4
                Case 12
                    driveProperty = MitsubishiModbusOffsetsA800.CAPACITY_CHARS_5_6
                Case LAST_COMMAND_TO_SEND
                    driveProperty = MitsubishiModbusOffsetsA800.MOTOR_POLES
            End Select

            Dim command As String = (
                String.Format("{0},{1}",
                               MotorOpcodes.MODBUS_READ_REGISTER,
                               driveProperty))

            _drive.PollingQue.Enqueue(command)

            _drive.PollingQue.Enqueue(
                        String.Format("{0}", MotorOpcodes.MODBUS_READ_REGISTER_RETURN))
        End Sub

        Protected Overrides Sub HandleValidResponse(ByVal value() As String)
            Dim parsedInt As Integer = Integer.Parse(value(1))

            ' Once on the poles read, any valid reply decides the series. Before that, a reply of
            ' 0 is accepted but changes nothing, so the next request reads the same register
            ' again.
            If _cmd = LAST_COMMAND_TO_SEND Then
                DetermineDriveModel(parsedInt)
            Else
                If parsedInt > 0 Then
                    ParseA800Model(value)
                End If
            End If
        End Sub

        Protected Overrides Sub HandleRetry()
            _drive.DriveModel = "Sensing"
            _drive.DriveModelNumber = Drive.DriveModelEnum.Sensing
        End Sub

        Protected Overrides Sub HandleLastTry()
            ' Gives the poles read a fresh set of tries instead of the single one left. When
            ' already on the poles read nothing changes here, so the following failure ends in
            ' HandleNoResponse.
            If _cmd <> LAST_COMMAND_TO_SEND Then
                _cmd = LAST_COMMAND_TO_SEND
                CurrentTry = 0
            End If
        End Sub

        Protected Overrides Sub HandleNoResponse()
            'If the last command was sent and no response - assume it is a D700
            ActivityLog.Instance.AddLogItem(
                    New LogItem(Me, "Giving up on detecting model", TraceEventType.Information))
            ' -10 is not positive, so this yields D700 unless enough A800 registers were already
            ' decoded.
            DetermineDriveModel(-10)
        End Sub

        Private Sub DetermineDriveModel(ByVal registerValue As Integer)
            ' Example: two decoded registers followed by a poles reply of 2 give A700, while three
            ' decoded registers give A800 whatever the poles value is.
            If _a800ModelCharsCount >= A800_MIN_CHARS_COUNT Then
                _drive.DriveModel = "A800 Series"
                _drive.DriveModelNumber = Drive.DriveModelEnum.A800
            ElseIf registerValue > 0 Then
                'ParsedInt is irrelevant (not = 0), A700 = non 0 register.
                _drive.DriveModel = "A700 Series"
                _drive.DriveModelNumber = Drive.DriveModelEnum.A700
            Else
                _drive.DriveModel = "D700 Series"
                _drive.DriveModelNumber = Drive.DriveModelEnum.D700
            End If

            _drive.DriveDetected = Drive.DriveDetectedStatus.Detected
            ActivityLog.Instance.AddLogItem(
                    New LogItem(Me, _drive.DriveModel, TraceEventType.Information))
            TransitionToState(Drive.DriveStateEnum.ReadFaultHistory)
        End Sub

        Private Sub ParseA800Model(ByVal responseStrings() As String)
            Dim highByte, lowByte As Char

            ' Counts registers rather than characters, so a register that adds no characters still
            ' counts toward A800_MIN_CHARS_COUNT.
            _a800ModelCharsCount += 1
            highByte = GetHighByte(responseStrings)
            lowByte = GetLowByte(responseStrings)

            _a800Model += NextValidCharacter(lowByte, highByte)
            ' Only moves the cursor to the next register; the read itself is queued by the next
            ' GenerateRequests call.
            _cmd += 1

            _drive.DriveModel = _a800Model
            CurrentTry = 0

            ' After the thirteenth register (_cmd 12) the model text is complete, so A800 is set
            ' directly and the poles read is skipped.
            If _cmd > 12 Then
                ActivityLog.Instance.AddLogItem(
                    New LogItem(Me, _drive.DriveModel, TraceEventType.Information))
                _drive.DriveDetected = Drive.DriveDetectedStatus.Detected
                _drive.DriveModelNumber = Drive.DriveModelEnum.A800
                TransitionToState(Drive.DriveStateEnum.ReadFaultHistory)
            End If
        End Sub

        Private Function GetHighByte(ByVal responseStrings() As String) As Char
            Try
                ' Takes the first two hex digits of the value. A value with a single hex digit
                ' makes Substring throw, and the catch returns a space.
                Dim hexValue As String = Hex(responseStrings(1))
                Return ByteToChar(Convert.ToByte(hexValue.Substring(0, 2), 16))
            Catch e As ArgumentOutOfRangeException
                Return " "
            End Try
        End Function

        Private Function GetLowByte(ByVal responseStrings() As String) As Char
            Try
                Dim hexValue As String = Hex(responseStrings(1))
                ' Takes hex digits three and four: for "4134" this gives "34", and the high byte
                ' gets "41". A value with fewer than four hex digits yields a space, and with more
                ' than four only the leftmost four are used.
                Return ByteToChar(Convert.ToByte(hexValue.Substring(2, 2), 16))
            Catch e As ArgumentOutOfRangeException
                Return " "
            End Try
        End Function

        Private Function ByteToChar(ByVal bite As Byte) As Char
            ' Keeps only A–Z, 0–9, '-' and space. Any other byte, including a lowercase letter,
            ' becomes a space.
            If bite >= Asc("A") And bite <= Asc("Z") Then
                Return CChar(Chr(bite))
            ElseIf bite >= Asc("0") And bite <= Asc("9") Then
                Return CChar(Chr(bite))
            ElseIf bite = Asc("-") Or bite = Asc(" ") Then
                Return CChar(Chr(bite))
            Else
                Return " "c
            End If
        End Function

        Private Function NextValidCharacter(ByVal lowerByte As String, ByVal upperByte As String) As String
            Dim ret As New StringBuilder

            ' Two equal characters, such as two padding spaces, add nothing and leave _lastChar
            ' unchanged.
            If lowerByte.Equals(upperByte) Then
                Return ""
            End If

            ' A character equal to the last one appended is skipped, even across registers: after
            ' "A", a pair "A","B" adds only "B".
            If Not upperByte.Equals(_lastChar) Then
                ret.Append(upperByte)
                _lastChar = upperByte
            End If

            If Not lowerByte.Equals(_lastChar) Then
                ret.Append(lowerByte)
                _lastChar = lowerByte
            End If

            Return ret.ToString()
        End Function

        Public Overrides Sub ResetState()
            MyBase.ResetState()
            _a800Model = ""
            _cmd = 0
            _lastChar = vbNullChar
            _a800ModelCharsCount = 0
        End Sub

        Public Overrides Function ToString() As String
            Return _drive.Motor.Name & ": Drive - State: " & "Detect Model"
        End Function

    End Class

End Namespace
