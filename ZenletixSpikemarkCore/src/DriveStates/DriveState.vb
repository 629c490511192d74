' Base for the drive polling states. GenerateRequests queues a state's requests, and
' HandleResponse classifies the reply and calls the matching hook. TransitionToState swaps
' _drive.DriveState using _drive.States, and subclasses override only the hooks they need. The try
' counter grows only when a subclass calls MyBase.GenerateRequests, and the retry and give-up
' decisions depend on it.
Imports Zenletix.SpikemarkCore.DriveStates

Namespace DriveStates

    Public Class DriveState
        Public Const MAX_RETRIES As Integer = 20
        Public Const MAX_FAULT_HISTORY_RETRIES As Integer = 100

        ReadOnly _maxTries As Integer
        Protected ReadOnly _drive As Drive
        Private _currentTry As Integer

        Protected Sub New(ByVal drive As Drive, ByVal maxDriveRetries As Integer)
            _drive = drive
            _currentTry = 0
            _maxTries = maxDriveRetries
        End Sub

        Public Property CurrentTry() As Integer
            Get
                Return _currentTry
            End Get
            Protected Set(ByVal value As Integer)
                _currentTry = value
            End Set
        End Property

        Public Overridable Sub GenerateRequests()
            _currentTry += 1
        End Sub

        Public Overridable Sub HandleResponse(ByVal value() As String)
            ' Dispatches on _drive.DriveState rather than Me, so whichever state is current when
            ' the reply arrives handles it.
            If _drive.DriveState.IsValidResponse(value) Then
                _drive.DriveState.HandleValidResponse(value)
            ElseIf _drive.DriveState.AllowedToRetry() And Not _drive.DriveState.LastTry() Then
                _drive.DriveState.HandleRetry()
                _drive.DriveState.GenerateRequests()
            ElseIf _drive.DriveState.AllowedToRetry() And _drive.DriveState.LastTry() Then
                _drive.DriveState.HandleLastTry()
                _drive.DriveState.GenerateRequests()
            Else
                _drive.DriveState.HandleNoResponse()
            End If
        End Sub

        Protected Overridable Function IsValidResponse(ByVal value() As String) As Boolean
            Dim returnVal As Integer

            ' value must have at least two elements. A non-numeric or negative value(1) makes the
            ' reply invalid.
            If Integer.TryParse(value(1), returnVal) Then
                If returnVal >= 0 Then
                    Return True
                End If
            End If
            Return False
        End Function

        Protected Overridable Function AllowedToRetry() As Boolean
            If _currentTry >= _maxTries Then
                Return False
            Else
                Return True
            End If
        End Function

        Protected Overridable Function LastTry() As Boolean
            ' True only when exactly one try remains.
            If _maxTries - _currentTry = 1 Then
                Return True
            Else
                Return False
            End If
        End Function

        Protected Overridable Sub HandleValidResponse(ByVal value() As String)
            ' do nothing
        End Sub

        Protected Overridable Sub HandleRetry()
            'do nothing
        End Sub

        Protected Overridable Sub HandleLastTry()
            ' do nothing
        End Sub

        Protected Overridable Sub HandleNoResponse()
            ' do nothing
        End Sub

        Public Overridable Sub ResetState()
            _currentTry = 0
        End Sub

        Protected Overridable Sub TransitioningToMe()
            ' do nothing
        End Sub

        Public Overridable Sub SaveStats()

        End Sub

        Public Overridable Sub TransitionToState(ByVal newState As Drive.DriveStateEnum)
            ' Resets the outgoing state first, so a later return to it starts at try 0 with its
            ' own data cleared. The new state then queues its first requests at once.
            _drive.DriveState.ResetState()
            _drive.DriveState = _drive.States.Item(newState)
            _drive.DriveState.TransitioningToMe()
            _drive.DriveState.GenerateRequests()
        End Sub

    End Class

End Namespace
