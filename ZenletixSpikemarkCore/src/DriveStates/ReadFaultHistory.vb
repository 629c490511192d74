' Reads the drive's eight fault history registers one after another by walking a linked list of
' register nodes. Each known non-zero fault code is looked up in _drive.DriveErrors, put in front
' of a display message and collected. After the last register, the message is published and the
' distinct codes are saved to _drive.FaultHistory with the current cue. The state then resets and
' moves to Idle. A register that keeps failing is skipped once its tries run out.
Imports System.Diagnostics
Imports Zenletix.SpikemarkCore.DriveStates

Namespace DriveStates

    Public Class ReadFaultHistory
        Inherits DriveState
        Private _faultMessageList As New List(Of Integer)
        ''' <summary>
        ''' Each new message goes in front: faults read as X then Y give "Y", a newline, "X", a
        ''' newline.
        ''' </summary>
        Private _faultMessageToDisplay As String = ""

        Private _firstNode As DriveStateLLNode
        Private _lastNode As DriveStateLLNode
        Private _currentNode As DriveStateLLNode

        Public Sub New(ByVal drive As Drive, ByVal maxDriveRetries As Integer)
            MyBase.New(drive, maxDriveRetries)
            ' Built once per instance. ResetState only rewinds _currentNode and reuses the same
            ' nodes.
            BuildLinkedList()
            _currentNode = _firstNode
        End Sub

        Public Overrides Sub GenerateRequests()
            MyBase.GenerateRequests()
            _drive.PollingQue.Enqueue(
                      String.Format("{0},{1}", MotorOpcodes.MODBUS_READ_REGISTER, _currentNode.Register))
            _drive.PollingQue.Enqueue(
                       String.Format("{0}", MotorOpcodes.MODBUS_READ_REGISTER_RETURN))
        End Sub

        Protected Overrides Sub HandleValidResponse(ByVal value() As String)
            ' The base IsValidResponse has already checked that value(1) is a non-negative
            ' integer, so Parse cannot fail here.
            Dim faultNumber As Integer = Integer.Parse(value(1))

            'Fault occured 
            If _drive.DriveErrors.ContainsKey(faultNumber) AndAlso faultNumber > 0 Then
                ' The ContainsKey check also ensures that SaveFaults can look up every collected
                ' code.
                _faultMessageToDisplay = _drive.DriveErrors.Item(faultNumber) & vbNewLine & _faultMessageToDisplay
                _faultMessageList.Add(faultNumber)    'added fault history number the to list of all faults
                ActivityLog.Instance.AddLogItem(
                    New LogItem(Me, faultNumber & " Fault On History " & _currentNode.Register & " Register", TraceEventType.Information))

                NextFaultRegister()
            ElseIf faultNumber = 0 Then
                ActivityLog.Instance.AddLogItem(
                     New LogItem(Me, "No Fault On " & _currentNode.Register & " History Register", TraceEventType.Information))

                NextFaultRegister()
            Else
                ' A positive code missing from DriveErrors is passed over without being logged or
                ' saved.
                NextFaultRegister()
            End If
        End Sub

        Protected Overrides Sub HandleNoResponse()
            ' Gives up on this register only; the walk continues with the next one.
            CurrentTry = 0
            ActivityLog.Instance.AddLogItem(
                   New LogItem(Me, "All Attempts Hit On " & _currentNode.Register & " History Register", TraceEventType.Information))
            NextFaultRegister()
        End Sub

        Private Sub NextFaultRegister()
            'go onto the next fault register
            If _currentNode IsNot _lastNode Then
                _currentNode = _currentNode.Next_
                CurrentTry = 0
                ' The state has not changed yet, so this queues the read for the new node on this
                ' same instance and counts it as try 1.
                _drive.DriveState.GenerateRequests()
            Else
                Show.Instance.IsDirtyLog = True
                _drive.DriveFaultErrorMessage = _faultMessageToDisplay 'new message to show
                ' Must run before ResetState, which discards the collected codes.
                SaveFaults()
                ' TransitionToState resets this state again, and both resets leave the same
                ' cleared fields.
                ResetState()
                TransitionToState(Drive.DriveStateEnum.Idle)
            End If
        End Sub

        Private Sub SaveFaults()
            ' If no faults were collected, nothing is saved or logged as an error.
            If _faultMessageList.Count <> 0 Then

                ' removes duplicate values from list 
                Dim distinctFaultList As List(Of Integer) = _faultMessageList.Distinct.ToList

                ' The cue is read once for the whole batch. With no current cue, Integer.MinValue
                ' is stored as the cue ID, and every fault is stamped with the time of saving
                ' rather than the time of reading.
                Dim currentCue As Cue = Show.Instance.CueSelectionManager.CurrentCue

                For Each number In distinctFaultList
                    Dim fault As DriveFaults

                    If currentCue IsNot Nothing Then
                        fault = New DriveFaults(_drive.DriveErrors(number), Date.Now, currentCue.ID)
                    Else
                        fault = New DriveFaults(_drive.DriveErrors(number), Date.Now, Integer.MinValue)
                    End If

                    'writes to errorLog
                    ActivityLog.Instance.AddLogItem(
                            New LogItem(Me, fault.ToString, TraceEventType.Error))

                    'saves the fault for history
                    _drive.FaultHistory.Add(fault)

                Next
            End If
        End Sub

        Public Overrides Sub ResetState()
            MyBase.ResetState()
            _faultMessageToDisplay = ""
            _faultMessageList = New List(Of Integer)
            _currentNode = _firstNode
        End Sub

        Private Sub BuildLinkedList()
            ' The nodes follow FAULT_HISTORY_1 to 8 in order. fault8 keeps Next_ as Nothing, and
            ' the walk stops by comparing the current node against _lastNode.
            Dim fault1 As New DriveStateLLNode(MitsubishiModbusOffsets.FAULT_HISTORY_1)
            Dim fault2 As New DriveStateLLNode(MitsubishiModbusOffsets.FAULT_HISTORY_2)
            Dim fault3 As New DriveStateLLNode(MitsubishiModbusOffsets.FAULT_HISTORY_3)
            Dim fault4 As New DriveStateLLNode(MitsubishiModbusOffsets.FAULT_HISTORY_4)
            Dim fault5 As New DriveStateLLNode(MitsubishiModbusOffsets.FAULT_HISTORY_5)
            Dim fault6 As New DriveStateLLNode(MitsubishiModbusOffsets.FAULT_HISTORY_6)
            Dim fault7 As New DriveStateLLNode(MitsubishiModbusOffsets.FAULT_HISTORY_7)
            Dim fault8 As New DriveStateLLNode(MitsubishiModbusOffsets.FAULT_HISTORY_8)

            fault1.Next_ = fault2
            fault2.Next_ = fault3
            fault3.Next_ = fault4
            fault4.Next_ = fault5
            fault5.Next_ = fault6
            fault6.Next_ = fault7
            fault7.Next_ = fault8

            _firstNode = fault1
            _lastNode = fault8
        End Sub

        Public Overrides Function ToString() As String
            Return _drive.Motor.Name & ": Drive - State: " & "Detect Drive Faults"
        End Function

    End Class

End Namespace
