''' <summary>
''' Holds one pending Modbus command: the unit to address, the request kind, the coil number and the
''' value to write. WriteCoil is the only kind defined. It also carries a writable Response status.
''' The constructor fills every field and sets Response to Unknown, so a new request starts in that
''' state, with OK and Err as the other outcomes. ToString gives a one-line summary for logs.
''' </summary>
Public Class ModbusRequest
    Public Enum RequestType
        WriteCoil
    End Enum

    Public Enum ResponseCode
        Unknown ' Waiting on Response
        OK
        Err
    End Enum

    Private _Request As RequestType

    Public Property Request() As RequestType
        Get
            Return _Request
        End Get
        Set(ByVal value As RequestType)
            _Request = value
        End Set
    End Property

    Private _Coil As Int32

    Public Property Coil() As Int32
        Get
            Return _Coil
        End Get
        Set(ByVal value As Int32)
            _Coil = value
        End Set
    End Property

    Private _CoilValue As Boolean

    Public Property CoilValue() As Boolean
        Get
            Return _CoilValue
        End Get
        Set(ByVal value As Boolean)
            _CoilValue = value
        End Set
    End Property

    Private _Response As ResponseCode

    Public Property Response() As ResponseCode
        Get
            Return _Response
        End Get
        Set(ByVal value As ResponseCode)
            _Response = value
        End Set
    End Property

    Private _UnitId As Int32

    Public Property UnitId() As Int32
        Get
            Return _UnitId
        End Get
        Set(ByVal value As Int32)
            _UnitId = value
        End Set
    End Property

    Sub New(ByVal unitId As Int32, ByVal request As RequestType, ByVal coil As Int32, ByVal coilValue As Boolean)
        Me.UnitId = unitId
        Me.Request = request
        Me.Coil = coil
        Me.CoilValue = coilValue
        Me.Response = ResponseCode.Unknown
    End Sub

    Public Overrides Function ToString() As String
        ' Example: unit 1 writing True to coil 5 prints "Modbus Request - UnitID:1 Type:WriteCoil
        ' Coil:5 Value:True".
        Return String.Format("Modbus Request - UnitID:{0} Type:{1} Coil:{2} Value:{3}", UnitId, Request, Coil, CoilValue)
    End Function
End Class
