' Drive states that talk to the drive over Modbus by queueing text commands on the drive's
' PollingQue. Each GenerateRequests enqueues one or more "opcode,register[,value]" strings
' followed by a MODBUS_READ_REGISTER_RETURN entry. The IsValidResponse, HandleValidResponse and
' HandleNoResponse overrides then judge and consume the replies, whose value sits at index 1,
' store results on the Drive and call TransitionToState. ReadParams walks a linked list of
' registers one read at a time. The three poll states sample current and/or frequency until the
' movement's time runs out, then save statistics. ResetDriveState hands over to ReadFaultHistory,
' and WriteParams hands over to ReadParams so the written values are read back.
Imports Zenletix.SpikemarkCore.Modbus
Imports NModbus
Imports System.Math

Namespace DriveStates

    ''' <summary>
    ''' Reads drive parameters one register per request. Each DriveStateLLNode pairs a register with
    ''' the name of a Drive property, and each reply is written into that property by reflection.
    ''' The list is rebuilt on construction and on ResetState, and extra registers are appended on
    ''' the first GenerateRequests of a run.
    ''' </summary>
    Public Class ReadParams : Inherits DriveState
        ''' <summary>
        ''' Polling interval applied while this state runs; the interval in force before it is kept
        ''' in _oldPollingInterval and restored by ResetState.
        ''' </summary>
        Const SLOW_POLLING_SPEED = 150
        ''' <summary>
        ''' Used with GetProperty to find the Drive property named by each node, so DriveProperty
        ''' strings must match public Drive property names exactly.
        ''' </summary>
        Private ReadOnly _driveType As Type = GetType(Drive)
        ''' <summary>
        ''' True once SetLastNode has appended the extended registers, which stops them being
        ''' appended again on every request until ResetState rebuilds the list.
        ''' </summary>
        Private _lastNodeSet As Boolean
        Private _firstNode As DriveStateLLNode
        Private _lastNode As DriveStateLLNode
        Private _currentNode As DriveStateLLNode
        Private _oldPollingInterval As Integer

        Public Sub New(drive As Drive, maxDriveRetries As Integer)
            MyBase.New(drive, maxDriveRetries)
            BuildLinkedList()
            _currentNode = _firstNode
            _lastNodeSet = False
            ' Captured here as well, so ResetState has an interval to restore even if
            ' TransitioningToMe never ran.
            _oldPollingInterval = _drive.ConnectionPoller.PollingInterval
        End Sub

        Public Overrides Sub GenerateRequests()
            MyBase.GenerateRequests()

            ' Switches to the slow interval only once per run. For example, at an interval of 50,
            ' 50 is saved and 150 is set; later calls see 150 and skip, so the saved 50 is not
            ' overwritten.
            If _drive.ConnectionPoller.PollingInterval <> SLOW_POLLING_SPEED Then
                TransitioningToMe()
            End If

            ' Extends the list before the first read, so NextNode, which stops at _lastNode, walks
            ' through the extended registers too.
            SetLastNode()

            ' Only the current node's register is requested here; the next one is queued from
            ' NextNode after this reply has been handled.
            _drive.PollingQue.Enqueue( _
                    $"{MotorOpcodes.MODBUS_READ_REGISTER},{_currentNode.Register}")
            _drive.PollingQue.Enqueue( _
                $"{MotorOpcodes.MODBUS_READ_REGISTER_RETURN}")
        End Sub

        Protected Overrides Sub TransitioningToMe()
            _oldPollingInterval = _drive.ConnectionPoller.PollingInterval
            _drive.ConnectionPoller.PollingInterval = SLOW_POLLING_SPEED
        End Sub

        Protected Overrides Function IsValidResponse(value() As String) As Boolean
            Dim parsedValue As Integer

            ' A reply counts only when value(1) parses as an integer above zero, so a zero,
            ' negative or non-numeric reading is rejected rather than stored.
            If Integer.TryParse(value(1), parsedValue) Then
                If parsedValue > 0 Then
                    Return True
                End If
            End If

            Return False
        End Function

        Protected Overrides Sub HandleValidResponse(value() As String)
            ' The value is stored and the list advanced only when a property with the node's name
            ' exists on Drive.
            Dim parameter = _driveType.GetProperty(_currentNode.DriveProperty)

            If parameter IsNot Nothing Then
                ' Parsed as Decimal, so the target property must accept a Decimal through
                ' SetValue; a reply of "220" stores 220D.
                Dim paramValue = Decimal.Parse(value(1))

                ActivityLog.Instance.AddLogItem(
                    New LogItem(Me, _currentNode.Register & " - " & _currentNode.DriveProperty & " " & paramValue))

                parameter.SetValue(_drive, paramValue)
                NextNode()
            End If
        End Sub

        ''' <summary>
        ''' Unlike a valid reply, a failed read still advances: the property is set to zero and the
        ''' walk continues, so one unreadable register does not stop the rest.
        ''' </summary>
        Protected Overrides Sub HandleNoResponse()

            Dim parameter = _driveType.GetProperty(_currentNode.DriveProperty)

            If parameter IsNot Nothing Then
                ActivityLog.Instance.AddLogItem(
                    New LogItem(Me, "Failed read of " & _currentNode.DriveProperty))
                parameter.SetValue(
                    _drive, Decimal.Parse("0"))
            End If
            NextNode()
        End Sub

        Private Sub NextNode()

            ' Before the tail, this moves to the next node, clears the retry count for the new
            ' register and asks the drive to queue the next read; at the tail the run ends in
            ' Idle.
            If _currentNode IsNot _lastNode Then
                _currentNode = _currentNode.Next_
                CurrentTry = 0
                ' Goes through _drive.DriveState rather than Me, so the request comes from
                ' whichever state the drive currently holds.
                _drive.DriveState.GenerateRequests()
            Else
                TransitionToState(Drive.DriveStateEnum.Idle)
                Return
            End If
        End Sub

        Private Sub SetLastNode()

            ' D700 drives read only the six base registers; every other model gets the five
            ' extended ones appended, once per run.
            If _lastNodeSet OrElse _drive.DriveModelNumber = Drive.DriveModelEnum.D700 Then
                Return
            End If

            Dim a800Poles As New DriveStateLLNode(MitsubishiModbusOffsetsA800.MOTOR_POLES)
            a800Poles.DriveProperty = "VFDPoles"
            Dim a800Function As New DriveStateLLNode(MitsubishiModbusOffsetsA800.PLC_FUNCTION)
            a800Function.DriveProperty = "PlcFunction"
            Dim a800Encoder As New DriveStateLLNode(MitsubishiModbusOffsetsA800.ENCODER_PULSES)
            a800Encoder.DriveProperty = "VFDEncoder"
            Dim a800Overspeed As New DriveStateLLNode(MitsubishiModbusOffsetsA800.OVERSPEED_DETECTION)
            a800Overspeed.DriveProperty = "VFDOverspeed"
            Dim a800Terminal1 As New DriveStateLLNode(MitsubishiModbusOffsetsA800.TERMINAL_1_GAIN)
            a800Terminal1.DriveProperty = "VFDTerminal1"

            ' Links the extended nodes after the current tail, so the read order is the six base
            ' registers, then poles, PLC function, encoder, overspeed and terminal 1.
            _lastNode.Next_ = a800Poles
            a800Poles.Next_ = a800Function
            a800Function.Next_ = a800Encoder
            a800Encoder.Next_ = a800Overspeed
            a800Overspeed.Next_ = a800Terminal1

            _lastNode = a800Terminal1
            _lastNodeSet = True
        End Sub

        ''' <summary>
        ''' Builds a fresh six-node chain, dropping any extended nodes appended by SetLastNode; it
        ''' is called from the constructor and from ResetState.
        ''' </summary>
        Private Sub BuildLinkedList()

            Dim current As New DriveStateLLNode(MitsubishiModbusOffsets.RATED_CURRENT)
            current.DriveProperty = "VFDCurrent"
            Dim voltage As New DriveStateLLNode(MitsubishiModbusOffsets.RATED_VOLTAGE)
            voltage.DriveProperty = "VFDVoltage"
            Dim capacity As New DriveStateLLNode(MitsubishiModbusOffsets.MOTOR_CAPACITY)
            capacity.DriveProperty = "VFDCapacity"
            Dim baseHz As New DriveStateLLNode(MitsubishiModbusOffsets.BASE_FREQUENCY)
            baseHz.DriveProperty = "VFDBaseHz"
            Dim ratedHz As New DriveStateLLNode(MitsubishiModbusOffsets.RATED_FREQUENCY)
            ratedHz.DriveProperty = "VFDRatedHz"
            Dim terminal2 As New DriveStateLLNode(MitsubishiModbusOffsets.TERMINAL_2_FREQUENCY)
            terminal2.DriveProperty = "VFDTerminal2"

            current.Next_ = voltage
            voltage.Next_ = capacity
            capacity.Next_ = baseHz
            baseHz.Next_ = ratedHz
            ratedHz.Next_ = terminal2

            _firstNode = current
            _lastNode = terminal2
        End Sub

        ''' <summary>
        ''' Restores the start-of-run state: a fresh list starting at the first register, extensions
        ''' not yet added, and the polling interval saved before this state slowed it.
        ''' </summary>
        Public Overrides Sub ResetState()
            MyBase.ResetState()
            BuildLinkedList()
            _currentNode = _firstNode
            _lastNodeSet = False
            _drive.ConnectionPoller.PollingInterval = _oldPollingInterval
        End Sub

        Public Overrides Function ToString() As String
            Return _drive.Motor.Name & ": Drive - State: Read Parameters"
        End Function
    End Class

    ''' <summary>
    ''' Samples output current once per request while the previous movement is still running, then
    ''' saves amperage statistics and returns to Idle.
    ''' </summary>
    Public Class PollCurrent : Inherits DriveState
        Public Sub New(drive As Drive, maxDriveRetries As Integer)
            MyBase.New(drive, maxDriveRetries)
        End Sub

        Public Overrides Sub GenerateRequests()
            _drive.PollingQue.Enqueue(
                    $"{MotorOpcodes.MODBUS_READ_REGISTER},{MitsubishiModbusOffsets.OUTPUT_CURRENT}")
            _drive.PollingQue.Enqueue(
                $"{MotorOpcodes.MODBUS_READ_REGISTER_RETURN}")
        End Sub

        ''' <summary>
        ''' Ignores the reply's content. Validity depends only on TimeRemaining being above 0.1, so
        ''' once the movement's time runs out, the reply is rejected.
        ''' </summary>
        Protected Overrides Function IsValidResponse(value() As String) As Boolean
            Return _drive.PreviousMovement.TimeRemaining > 0.1
        End Function

        ''' <summary>
        ''' Returns False so this state allows no retries; together with HandleNoResponse calling
        ''' SaveStats, the end of the movement closes the state instead of repeating reads.
        ''' </summary>
        Protected Overrides Function AllowedToRetry() As Boolean
            Return False
        End Function

        Protected Overrides Sub HandleNoResponse()
            SaveStats()
        End Sub

        Protected Overrides Sub HandleValidResponse(value() As String)
            ' value(1) is the raw register value, and negative values are skipped. The raw integer
            ' is kept in MovementAmps with the motor position, while CurrentAmps is scaled by
            ' 0.01, so 250 gives 2.5.
            Dim intVal As Integer = Int32.Parse(value(1))
            If intVal >= 0 Then
                _drive.MovementAmps.Add(
                    New Amperage(intVal, DateTime.Now, CType(_drive.Motor.Position.Value, Integer)))
                ' Frequency is not polled in this state, so CurrentHertz is held at zero.
                _drive.CurrentHertz = 0
                _drive.CurrentAmps = intVal * 0.01
            End If
        End Sub

        Public Overrides Sub SaveStats()
            ' Only current was sampled, so a zero Hertz entry with Integer.MinValue as its last
            ' argument is added to MovementHertz before both lists feed MotorMovementStats; only
            ' the amp extremes are copied to the drive.
            _drive.MovementHertz.Add(
                    New Hertz(0, DateTime.Now, 0, Integer.MinValue))
            Dim motorMovementStats As New MotorMovementStats(_drive.MovementAmps, _drive.MovementHertz)
            _drive.MaxAmperage = motorMovementStats.MaxAmps.Value
            _drive.MinAmperage = motorMovementStats.MinAmps.Value
            _drive.PreviousMovement.DriveHistory.Add(motorMovementStats)

            ActivityLog.Instance.AddLogItem(
                New LogItem(Me, "Saving current stats"))

            TransitionToState(Drive.DriveStateEnum.Idle)
        End Sub

        ''' <summary>
        ''' Clears the live current and frequency readings held on the drive.
        ''' </summary>
        Public Overrides Sub ResetState()
            MyBase.ResetState()
            _drive.CurrentAmps = 0
            _drive.CurrentHertz = 0
        End Sub

        Public Overrides Function ToString() As String
            Return _drive.Motor.Name & ": Drive - State: Poll Current"
        End Function
    End Class

    ''' <summary>
    ''' Alternates frequency and current reads on successive requests while the movement runs,
    ''' keeping both sample lists, then saves both sets of extremes and returns to Idle.
    ''' </summary>
    Public Class PollCurrentAndFrequency : Inherits DriveState
        ''' <summary>
        ''' Selects which register the next request reads; it starts False, so the first read is
        ''' output frequency.
        ''' </summary>
        Private _current As Boolean = False

        Public Sub New(drive As Drive, maxDriveRetries As Integer)
            MyBase.New(drive, maxDriveRetries)
        End Sub

        Public Overrides Sub GenerateRequests()
            ' GenerateRequests only reads the flag and HandleValidResponse flips it, so each
            ' handled reply is matched to the register last requested.
            If _current Then
                _drive.PollingQue.Enqueue(
                        $"{MotorOpcodes.MODBUS_READ_REGISTER},{MitsubishiModbusOffsets.OUTPUT_CURRENT}")
                _drive.PollingQue.Enqueue(
                    $"{MotorOpcodes.MODBUS_READ_REGISTER_RETURN}")
            Else
                _drive.PollingQue.Enqueue(
                    $"{MotorOpcodes.MODBUS_READ_REGISTER},{MitsubishiModbusOffsets.OUTPUT_FREQUECY}")
                _drive.PollingQue.Enqueue(
                    $"{MotorOpcodes.MODBUS_READ_REGISTER_RETURN}")
            End If
        End Sub

        Protected Overrides Function IsValidResponse(value() As String) As Boolean
            Return _drive.PreviousMovement.TimeRemaining > 0.1
        End Function

        Protected Overrides Function AllowedToRetry() As Boolean
            Return False
        End Function

        Protected Overrides Sub HandleNoResponse()
            SaveStats()
        End Sub

        Protected Overrides Sub HandleValidResponse(value() As String)
            Dim intVal As Integer = Int32.Parse(value(1))
            ' A negative reading is skipped, but the flag below still flips, so the next request
            ' moves on to the other register.
            If intVal >= 0 Then
                ' The raw reading goes into the list for the register just read, and the live
                ' value is scaled by the matching conversion constant.
                If _current Then
                    _drive.MovementAmps.Add(
                        New Amperage(intVal, DateTime.Now, CType(_drive.Motor.Position.Value, Integer)))
                    _drive.CurrentAmps = intVal * MitsubishiConversions.OUTPUT_CURRENT_CONVERSION
                ElseIf _current = False Then
                    _drive.MovementHertz.Add(
                        New Hertz(intVal, DateTime.Now, CType(_drive.Motor.Position.Value, Integer)))
                    _drive.CurrentHertz = intVal * MitsubishiConversions.OUTPUT_FREQUECY_CONVERSION
                End If
            End If

            'alternate b/w current and frequency
            _current = If(_current, False, True)
        End Sub

        Public Overrides Sub SaveStats()

            ' Both lists were filled by polling, so no zero entry is added here, unlike in
            ' PollCurrent and PollFrequency.
            Dim motorMovementStats As New MotorMovementStats(_drive.MovementAmps, _drive.MovementHertz)
            _drive.MaxAmperage = motorMovementStats.MaxAmps.Value
            _drive.MinAmperage = motorMovementStats.MinAmps.Value
            _drive.MaxHertz = motorMovementStats.MaxHertz.Value
            _drive.MinHertz = motorMovementStats.MinHertz.Value
            _drive.PreviousMovement.DriveHistory.Add(motorMovementStats)

            ActivityLog.Instance.AddLogItem(
                New LogItem(Me, "Saving current & frequency stats"))

            TransitionToState(Drive.DriveStateEnum.Idle)
        End Sub

        Public Overrides Sub ResetState()
            MyBase.ResetState()
            _drive.CurrentAmps = 0
            _drive.CurrentHertz = 0
            ' Resets the flag so the next run starts with frequency again.
            _current = False
        End Sub

        Public Overrides Function ToString() As String
            Return _drive.Motor.Name & ": Drive - State: Poll Current & Frequency"
        End Function
    End Class

    ''' <summary>
    ''' Frequency-only counterpart of PollCurrent: samples output frequency while the movement runs,
    ''' then saves frequency extremes and returns to Idle.
    ''' </summary>
    Public Class PollFrequency : Inherits DriveState
        Public Sub New(drive As Drive, maxDriveRetries As Integer)
            MyBase.New(drive, maxDriveRetries)
        End Sub

        Public Overrides Sub GenerateRequests()
            _drive.PollingQue.Enqueue(
                    $"{MotorOpcodes.MODBUS_READ_REGISTER},{MitsubishiModbusOffsets.OUTPUT_FREQUECY}")
            _drive.PollingQue.Enqueue(
                    $"{MotorOpcodes.MODBUS_READ_REGISTER_RETURN}")
        End Sub

        Protected Overrides Function IsValidResponse(value() As String) As Boolean
            Return _drive.PreviousMovement.TimeRemaining > 0.1
        End Function

        Protected Overrides Function AllowedToRetry() As Boolean
            Return False
        End Function

        Protected Overrides Sub HandleNoResponse()
            SaveStats()
        End Sub

        Protected Overrides Sub HandleValidResponse(value() As String)
            Dim intVal As Integer = Int32.Parse(value(1))
            If intVal >= 0 Then
                _drive.MovementHertz.Add(
                        New Hertz(intVal, DateTime.Now, CType(_drive.Motor.Position.Value, Integer)))
                ' The raw value is kept in MovementHertz and scaled by 0.01, so 6000 gives 60;
                ' current is not polled, so CurrentAmps stays zero.
                _drive.CurrentHertz = intVal * 0.01
                _drive.CurrentAmps = 0
            End If
        End Sub

        Public Overrides Sub SaveStats()
            ' Mirrors PollCurrent.SaveStats with the lists swapped: a zero Amperage entry is added
            ' because no current was sampled, and only the hertz extremes are copied.
            _drive.MovementAmps.Add(
                    New Amperage(0, DateTime.Now, 0, Integer.MinValue))
            Dim motorMovementStats As New MotorMovementStats(_drive.MovementAmps, _drive.MovementHertz)
            _drive.MaxHertz = motorMovementStats.MaxHertz.Value
            _drive.MinHertz = motorMovementStats.MinHertz.Value
            _drive.PreviousMovement.DriveHistory.Add(motorMovementStats)

            ActivityLog.Instance.AddLogItem(
                New LogItem(Me, "Saving frequency stats"))

            TransitionToState(Drive.DriveStateEnum.Idle)
        End Sub

        Public Overrides Sub ResetState()
            MyBase.ResetState()
            _drive.CurrentAmps = 0
            _drive.CurrentHertz = 0
        End Sub

        Public Overrides Function ToString() As String
            Return _drive.Motor.Name & ": Drive - State: Poll Frequency"
        End Function
    End Class

    ''' <summary>
    ''' Queues a fixed sequence of register writes and moves on to ReadFaultHistory after any reply.
    ''' </summary>
    Public Class ResetDriveState : Inherits DriveState

        Public Sub New(drive As Drive, maxDriveRetries As Integer)
            MyBase.New(drive, maxDriveRetries)
        End Sub

        Public Overrides Sub GenerateRequests()
            MyBase.GenerateRequests()
            ' Writes go out in queue order: the fault history register, operation mode set to
            ' NET_MODE, the reset register, then operation mode back to EXT_MODE. The reset write
            ' is therefore sent while the mode is NET_MODE.
            _drive.PollingQue.Enqueue(
                $"{MotorOpcodes.MODBUS_WRITE_REGISTER},{MitsubishiModbusOffsets.FAULT_HISTORY_1},{147}")
            _drive.PollingQue.Enqueue(
                $"{MotorOpcodes.MODBUS_WRITE_REGISTER},{MitsubishiModbusOffsets.OPERTATION_MODE},{MitsubishiValues.NET_MODE}")
            _drive.PollingQue.Enqueue(
                $"{MotorOpcodes.MODBUS_WRITE_REGISTER},{MitsubishiModbusOffsets.RESET_DRIVE},{1}")
            _drive.PollingQue.Enqueue(
                $"{MotorOpcodes.MODBUS_WRITE_REGISTER},{MitsubishiModbusOffsets.OPERTATION_MODE},{MitsubishiValues.EXT_MODE}")
            _drive.PollingQue.Enqueue(
                $"{MotorOpcodes.MODBUS_READ_REGISTER_RETURN}")
        End Sub

        Protected Overrides Function IsValidResponse(value() As String) As Boolean
            ' Every reply is accepted, so the state proceeds on the first handled reply.
            Return True
        End Function

        Protected Overrides Sub HandleValidResponse(value() As String)
            ActivityLog.Instance.AddLogItem(
                New LogItem(Me, "Resetting Drive"))
            ' Clears auto-tuning on the drive before fault history is read.
            _drive.IsAutoTuning = False
            TransitionToState(Drive.DriveStateEnum.ReadFaultHistory)
        End Sub

        Public Overrides Function ToString() As String
            Return _drive.Motor.Name & ": Drive - State: Reset Drive"
        End Function
    End Class

    ''' <summary>
    ''' Writes the drive's stored parameter values to their registers in one batch, then switches to
    ''' ReadParams so the drive's values are read back into the Drive properties.
    ''' </summary>
    Public Class WriteParams : Inherits DriveState
        Public Sub New(drive As Drive, maxDriveRetries As Integer)
            MyBase.New(drive, maxDriveRetries)
        End Sub

        Public Overrides Sub GenerateRequests()
            ' These six base registers match the six nodes ReadParams reads for every model.
            _drive.PollingQue.Enqueue(
                $"{MotorOpcodes.MODBUS_WRITE_REGISTER},{MitsubishiModbusOffsets.RATED_CURRENT},{_drive.RAWCurrent}")
            _drive.PollingQue.Enqueue(
                $"{MotorOpcodes.MODBUS_WRITE_REGISTER},{MitsubishiModbusOffsets.RATED_VOLTAGE},{_drive.RAWVoltage}")
            _drive.PollingQue.Enqueue(
                $"{MotorOpcodes.MODBUS_WRITE_REGISTER},{MitsubishiModbusOffsets.MOTOR_CAPACITY},{_drive.RAWCapacity}")
            _drive.PollingQue.Enqueue(
                $"{MotorOpcodes.MODBUS_WRITE_REGISTER},{MitsubishiModbusOffsets.BASE_FREQUENCY},{_drive.RAWBaseFrequency}")
            _drive.PollingQue.Enqueue(
                $"{MotorOpcodes.MODBUS_WRITE_REGISTER},{MitsubishiModbusOffsets.RATED_FREQUENCY},{_drive.RAWRatedFrequency}")
            _drive.PollingQue.Enqueue(
                $"{MotorOpcodes.MODBUS_WRITE_REGISTER},{MitsubishiModbusOffsets.TERMINAL_2_FREQUENCY},{_drive.RAWTerminal2}")
            ' Extended registers are written only for A700 and A800. PLC_FUNCTION, which
            ' ReadParams reads on non-D700 drives, is not written, and the encoder register takes
            ' EncoderPPR rather than a RAW value.
            If (_drive.DriveModelNumber = Drive.DriveModelEnum.A700) Or (_drive.DriveModelNumber = Drive.DriveModelEnum.A800) Then
                _drive.PollingQue.Enqueue(
                    $"{MotorOpcodes.MODBUS_WRITE_REGISTER},{MitsubishiModbusOffsetsA800.MOTOR_POLES},{_drive.RAWPoles}")
                _drive.PollingQue.Enqueue(
                    $"{MotorOpcodes.MODBUS_WRITE_REGISTER},{MitsubishiModbusOffsetsA800.ENCODER_PULSES},{_drive.EncoderPPR}")
                _drive.PollingQue.Enqueue(
                    $"{MotorOpcodes.MODBUS_WRITE_REGISTER},{MitsubishiModbusOffsetsA800.OVERSPEED_DETECTION},{_drive.RAWOverspeed}")
                _drive.PollingQue.Enqueue(
                    $"{MotorOpcodes.MODBUS_WRITE_REGISTER},{MitsubishiModbusOffsetsA800.TERMINAL_1_GAIN},{_drive.RAWTerminal1}")
            End If
            _drive.PollingQue.Enqueue(
                $"{MotorOpcodes.MODBUS_READ_REGISTER_RETURN}")
        End Sub

        Protected Overrides Function IsValidResponse(value() As String) As Boolean
            ' Any reply ends the batch; no value is checked.
            Return True
        End Function

        Protected Overrides Sub HandleValidResponse(value() As String)
            TransitionToState(Drive.DriveStateEnum.ReadParams)
        End Sub

        Public Overrides Function ToString() As String
            Return _drive.Motor.Name & ": Drive - State: Write Parameters"
        End Function
    End Class
End Namespace
