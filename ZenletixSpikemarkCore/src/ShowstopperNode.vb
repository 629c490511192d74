''' <summary>
''' Holds one node's e-stop status behind a two-step setter: a different value becomes the visible
''' Status only after it is set twice in a row. When RequiresFreshness is on, a node whose timestamp
''' has not been refreshed for 5000 ms is pushed toward Unknown on the next read of Status or the
''' next CheckFreshness. Timestamps are Environment.TickCount masked to be non-negative. Name and
''' Active changes mark the node dirty for saving, and each public setter raises PropertyChanged
''' only when the value really changes.
''' </summary>
Public Class ShowstopperNode
    Inherits PersistableComponent

    ''' <summary>
    ''' Milliseconds, compared against the tick difference in IsFresh.
    ''' </summary>
    Const FRESH_THRESHOLD As Integer = 5000

    Enum ShowstopperNodeStatus
        ''' <summary>
        ''' These numbers are the ones parsed from OP1 message fields; any other integer is treated
        ''' as Unknown there.
        ''' </summary>
        Engaged = 1
        Clear = 0
        Unknown = 2
    End Enum

    '## Variables ##
    Private _lastUpdatedAt As Integer
    Private _id As Integer
    Private _name As String
    Private _status As ShowstopperNodeStatus
    ''' <summary>
    ''' The value waiting to be confirmed; a second set of the same value moves it into _status.
    ''' </summary>
    Private _lastStatus As ShowstopperNodeStatus
    Private _active As Boolean
    Private _requiresFreshness As Boolean

    Public Sub New(id As Integer, Optional ByVal name As String = Nothing, Optional requireFreshness As Boolean = True)
        Me.Id = id
        Me.Name = name
        Me.RequiresFreshness = requireFreshness
        _status = ShowstopperNodeStatus.Unknown
        _lastStatus = ShowstopperNodeStatus.Unknown
        _lastUpdatedAt = GetTick()
    End Sub

    Public Property Id As Integer
        Get
            Return _id
        End Get
        Set(value As Integer)
            If value <> _id Then
                _id = value
                NotifyPropertyChanged(NameOf(Id))
            End If
        End Set
    End Property

    Public Property Name As String
        Get
            Return _name
        End Get
        Set(value As String)
            If Not value = _name Then
                _name = value
                Me.IsDirty = True
                NotifyPropertyChanged(NameOf(Name))
            End If
        End Set
    End Property


    Public Property Status As ShowstopperNodeStatus
        Get
            ' Reading Status can change it, so IsFaulted, IsClear and any getter of Status carry
            ' the same side effect.
            CheckFreshness()

            Return _status
        End Get
        Set(value As ShowstopperNodeStatus)
            ' Setting the current value again cancels any pending change, but it does not refresh
            ' the timestamp.
            If value = Me._status Then
                _lastStatus = Me._status
                Return
            End If

            ' Example: with Status Clear, setting Engaged only makes Engaged pending and restarts
            ' the timer; Status still reads Clear until Engaged is set again.
            If Not _lastStatus = value Then
                _lastStatus = value
                _lastUpdatedAt = GetTick()
                Return
            End If

            ' Reached only when value equals the pending _lastStatus, which confirms the change.
            _status = value
            _lastStatus = _status
            _lastUpdatedAt = GetTick()
            NotifyPropertyChanged(NameOf(Status))
        End Set
    End Property

    Public ReadOnly Property IsFaulted As Boolean
        Get
            Return Me.Status = ShowstopperNodeStatus.Engaged
        End Get
    End Property

    Public ReadOnly Property IsClear As Boolean
        Get
            Return Me.Status = ShowstopperNodeStatus.Clear
        End Get
    End Property

    Public ReadOnly Property IsFresh As Boolean
        Get
            ' Example: last update at tick 2147483000, now 500 after the wrap: 500 - 2147483000 =
            ' -2147482500, masked to 1148, which is under 5000, so the node is still fresh.
            Return ((CLng(GetTick()) - _lastUpdatedAt) And Integer.MaxValue) < FRESH_THRESHOLD
        End Get
    End Property

    Public Property Active As Boolean
        Get
            Return _active
        End Get
        Set(value As Boolean)
            If Not value = _active Then
                _active = value

                ' Someone clicked something
                IsDirty = True
                NotifyPropertyChanged(NameOf(Active))
            End If
        End Set
    End Property

    Public Property RequiresFreshness As Boolean
        Get
            Return _requiresFreshness
        End Get
        Set(value As Boolean)
            If Not value = _requiresFreshness Then
                _requiresFreshness = value
                NotifyPropertyChanged(NameOf(RequiresFreshness))
            End If
        End Set
    End Property

    Public Sub CheckFreshness()
        'reset status to unknown if stale and freshness is required
        If Not RequiresFreshness Or IsFresh Then Return
        ' This goes through the two-step setter, so the first stale check only makes Unknown
        ' pending and restarts the timer. Unknown shows at a stale check about 5000 ms later,
        ' unless the current status is set again in between and cancels it.
        Status = ShowstopperNodeStatus.Unknown
    End Sub

    Public Sub Reset()
        ' Writes _status directly, so Reset gives Unknown at once without the two-step
        ' confirmation.
        If _status <> ShowstopperNodeStatus.Unknown Then
            _status = ShowstopperNodeStatus.Unknown
            NotifyPropertyChanged(NameOf(Status))
        End If
        RequiresFreshness = True
        ' These two go through their setters, so they mark the node dirty when they change.
        Active = False
        Name = ""
        _lastStatus = ShowstopperNodeStatus.Unknown
        _lastUpdatedAt = GetTick()
    End Sub

    Private Function GetTick() As Integer
        ' Masking keeps the tick non-negative. It wraps to 0 after about 24.9 days, so IsFresh
        ' takes the difference modulo 2^31.
        Return Environment.TickCount And Integer.MaxValue
    End Function
End Class
