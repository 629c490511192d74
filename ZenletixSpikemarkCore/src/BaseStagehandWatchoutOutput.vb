Imports Zenletix.SpikemarkCore.ShowControlOutput

Public MustInherit Class BaseStagehandWatchoutOutput
    Inherits BaseStagehandCommunicationOutput


    ''' <summary>
    ''' The input name is wrapped in double quotes, and each command ends with CRLF.
    ''' </summary>
    Protected Const OUTPUT_STRING_FORMAT As String = "setInput ""{0}"" {1} {2}" & vbCrLf


    Protected _lastUpdateMS As Integer
    Protected _updateRateMS As Integer
    Private _includeTransitionRate As Boolean


    Public Property IncludeTransitionRate() As Boolean
        Get
            Return _includeTransitionRate
        End Get
        Set(value As Boolean)
            ' Raise the change notification only when the value actually differs, so listeners see
            ' no redundant events.
            If value <> _includeTransitionRate Then
                _includeTransitionRate = value
                NotifyPropertyChanged("IncludeTransitionRate")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Updates the motor driver
    ''' </summary>
    ''' <param name="tickMS">The number of milliseconds since the last motor position update</param>
    Public Overrides Sub Update(ByVal tickMS As Integer)
        OutputPositionToQueue(tickMS)
    End Sub

    Protected MustOverride Sub OutputPositionToQueue(ByVal tickMS As Integer)

    Protected Sub SendOutputMessage(ByVal positionOutput As String)
        ' A closed or unavailable connection drops this message instead of failing the update; any
        ' other exception still propagates to the caller.
        Try
            ShowControlConnection.AddOutputMessageToQueue(positionOutput)
        Catch ex As ObjectDisposedException
            ' Just don't send position output on this connection
        Catch ex As InvalidOperationException
            ' Just don't send position output on this connection
        End Try
    End Sub

End Class
