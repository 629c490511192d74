' Writes the user's parameter list (_drive.ParamSet) over Modbus in batches of at most ten; this
' state is entered from EndParameterClear. LoadParameterSet starts an enumerator on the first call
' and issues the next batch. ResponseReady calls it again when the reply for the batch's last
' register arrives, until the enumerator runs dry. It then disposes the enumerator and moves to
' EndWriteParamSet. The enumerator and flags live in this state object between calls and are
' cleared on completion or failure, so the next run starts afresh.
Imports ZENLETIX.Logging

Namespace DriveStates
    Public Class BeginWriteParamSet
        Inherits BaseBeginDriveState
        ''' <summary>
        ''' Drive register of the most recent write, used by ResponseReady to spot the end of a
        ''' batch; it holds Integer.MaxValue until the first write.
        ''' </summary>
        Private _lastRegister As Integer = Integer.MaxValue
        Private _paramSetEnum As IEnumerator(Of DriveParameter)
        ''' <summary>
        ''' Set once MoveNext returns False; it tells ResponseReady whether the matching reply ends
        ''' the whole set or only the current batch.
        ''' </summary>
        Private _doneIterating As Boolean = False
        Public Sub New(drive As Drive)
            MyBase.New(drive)
        End Sub

        Public Overrides Sub LoadParameterSet()
            ' A non-Nothing enumerator means a run is already in progress, so later calls continue
            ' it instead of restarting.
            If _paramSetEnum Is Nothing Then
                ' A missing or empty set returns the drive to Idle without writing anything.
                If _drive.ParamSet Is Nothing Then
                    ActivityLog.LogInfo(Me, "Invalid 1 parameter set")
                    _drive.State = _drive.States(Drive.DriveStateEnum.Idle)
                    Exit Sub
                ElseIf _drive.ParamSet.Count < 1 Then
                    ActivityLog.LogInfo(Me, "Invalid 2 parameter set")
                    _drive.State = _drive.States(Drive.DriveStateEnum.Idle)
                    Exit Sub
                Else
                    ActivityLog.LogInfo(Me, "Begin write parameter set")
                    _doneIterating = False
                    _paramSetEnum = _drive.ParamSet.GetEnumerator()
                End If
            End If

            Dim issued As Boolean = False
            ' Example: 23 params are sent in batches of 10, 10 and 3. In the third call MoveNext
            ' fails on the fourth pass, _doneIterating turns True, and the reply to the 23rd
            ' register finishes the state.
            For n As Integer = 0 To 9
                ' Make the retrieval pipeline larger than 1 request, write at most 10
                If _paramSetEnum.MoveNext Then
                    ' There's another param
                    issued = True
                    ActivityLog.LogInfo(Me, $"Param {_paramSetEnum.Current.ParamNumber} set value to {_paramSetEnum.Current.UserValue}")
                    _lastRegister = _paramSetEnum.Current.ConvertUserParamNumberToDriveParam()
                    _drive.IssueNetworkRequest($"{MotorOpcodes.MODBUS_WRITE_REGISTER},1,{_lastRegister},{_paramSetEnum.Current.ConvertUserUnitToDriveUnit()}")
                Else
                    ' The rest of the pipeline will no-op
                    _doneIterating = True
                End If
            Next

            ' Reached when the set size is a multiple of ten. For example, with 10 params the
            ' second call issues nothing, so no reply will follow and the state has to end here
            ' instead of in ResponseReady.
            If _doneIterating And Not issued Then
                ' Nothing left to write, the last response has already arrived
                ActivityLog.LogInfo(Me, "All parameters received")
                _paramSetEnum.Dispose()
                _paramSetEnum = Nothing
                _drive.State = _drive.States(Drive.DriveStateEnum.EndWriteParamSet)
            End If
        End Sub

        Protected Overrides Sub ResponseInvalid(response As FastStatusModbusResponse)
            ActivityLog.LogError(Me, $"Failed to write parameter Pr.{response.RequestedRegister} response {response.Register1Response}")
            ' Disposing and clearing the enumerator means a later run re-reads ParamSet from the
            ' start.
            If _paramSetEnum IsNot Nothing Then
                _paramSetEnum.Dispose()
                _paramSetEnum = Nothing
            End If
            _drive.State = _drive.States(Drive.DriveStateEnum.Idle)
        End Sub

        Protected Overrides Sub ResponseReady(response As FastStatusModbusResponse)
            ' Replies to the earlier writes of a batch fall through, so only one reply per batch
            ' drives progress.
            If response.RequestedRegister = _lastRegister Then
                If Not _doneIterating Then
                    ' Still have more to do, get more
                    LoadParameterSet()
                Else
                ' All done
                ActivityLog.LogInfo(Me, "All parameters received")
                _paramSetEnum.Dispose()
                _paramSetEnum = Nothing
                _drive.State = _drive.States(Drive.DriveStateEnum.EndWriteParamSet)
                End If
            End If
        End Sub

        Public Overrides Function ToString() As String
            Return "Begin Write Parameter set"
        End Function
    End Class

End Namespace
