''' <summary>
''' Gates cue execution behind an optional hold-to-run interlock held in two flags. ShouldEnforceHTR
''' is a persisted setting, so changing it marks the component dirty, while IsHTR is live state that
''' only notifies. Execute runs a cue directly when enforcement is off. When enforcement is on, it
''' runs the cue only while IsHTR is true. Dropping IsHTR while enforcement is on soft-stops every
''' stagehand supplied by the injected manager.
''' </summary>
Public Class CueExecutionManager
    Inherits PersistableComponent

    Private _stagehandSource As IStagehandManager
    Private _shouldEnforceHTR As Boolean = False

    Public Sub New(ByVal stagehandSource As IStagehandManager)
        _stagehandSource = stagehandSource
    End Sub

    Public Property ShouldEnforceHTR As Boolean
        Set(ByVal value As Boolean)
            If Not _shouldEnforceHTR = value Then
                _shouldEnforceHTR = value
                Me.IsDirty = True
                Me.NotifyPropertyChanged("ShouldEnforceHTR")
            End If
        End Set
        Get
            Return _shouldEnforceHTR
        End Get
    End Property

    Private _isHTR As Boolean = False

    Public Property IsHTR As Boolean
        Set(ByVal value As Boolean)
            If Not _isHTR = value Then
                _isHTR = value
                ' Only the true-to-false transition acts here: releasing hold-to-run while
                ' enforcement is on halts motion already under way, before listeners hear of the
                ' change.
                If Not _isHTR AndAlso ShouldEnforceHTR Then
                    AbortMotion()
                End If
                Me.NotifyPropertyChanged("IsHTR")
            End If
        End Set
        Get
            Return _isHTR
        End Get
    End Property

    Public Sub Execute(cue As Cue)
        If Not Me.ShouldEnforceHTR Then
            'safety isn't attached, just execute the cue
            DangerousExecute(cue)
        Else
            'safety IS attached, check before we start to raise the shades. Just show a log item and get on with it
            If Not IsHTR Then
                ActivityLog.Instance.AddLogItem(New LogItem(Me, "Abort execution deadman not enabled", TraceEventType.Information))
                Exit Sub
            End If

            cue.Run()


        End If
    End Sub

    Public Sub DangerousExecute(cue As Cue)
        ActivityLog.Instance.AddLogItem(New LogItem(Me, "Unenforced Execute", TraceEventType.Information))
        cue.Run()
    End Sub

    Public Overrides Function ToString() As String
        Return "Cue Execution Manager"
    End Function


    ''' <summary>
    ''' Walks the stagehands current at call time and requests a soft stop on each.
    ''' </summary>
    Private Sub AbortMotion()
        For Each Stagehand In _stagehandSource.Stagehands
            Stagehand.SoftStop()
        Next
    End Sub

End Class
