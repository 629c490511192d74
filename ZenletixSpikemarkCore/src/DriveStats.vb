''' <summary>
''' Data gathered during a spikemark spin
''' </summary>
Public Class DriveStats
    ''' <summary>
    ''' Backing field for DateRun
    ''' </summary>
    Private _DateRun As Date

    ''' <summary>
    ''' Backing field for Position
    ''' </summary>
    Private _Position As Double

    ''' <summary>
    ''' Backing field for Frequency
    ''' </summary>
    Private _Frequency As Double

    ''' <summary>
    ''' Backing field for Current
    ''' </summary>
    Private _Current As Double

    ''' <summary>
    ''' Backing field for Voltage
    ''' </summary>
    Private _Voltage As Double


    ''' <summary>
    ''' Creates a new instance of DriveStats
    ''' </summary>
    ''' <param name="stat">the object to copy</param>
    Public Sub New(stat As DriveStats)
        ' Keeps the source's DateRun instead of taking the current time.
        DateRun = stat.DateRun
        Me.Position = stat.Position
        Frequency = stat.Frequency
        Current = stat.Current
        Voltage = stat.Voltage
    End Sub

    ''' <summary>
    ''' Creates a new instance of DriveStats
    ''' </summary>
    Public Sub New(position As Double, frequency As Double, current As Double, voltage As Double)
        ' Local time at construction, not the time the reading was taken on the drive.
        DateRun = Now
        Me.Position = position
        Me.Frequency = frequency
        Me.Current = current
        Me.Voltage = voltage
    End Sub

    Public Property DateRun() As Date
        Get
            Return _DateRun
        End Get
        Set(ByVal value As Date)
            _DateRun = value
        End Set
    End Property

    Public Property Position() As Double
        Get
            Return _Position
        End Get
        Set(ByVal value As Double)
            _Position = value
        End Set
    End Property

    Public Property Frequency() As Double
        Get
            Return _Frequency
        End Get
        Set(ByVal value As Double)
            _Frequency = value
        End Set
    End Property

    Public Property Current() As Double
        Get
            Return _Current
        End Get
        Set(ByVal value As Double)
            _Current = value
        End Set
    End Property

    Public Property Voltage() As Double
        Get
            Return _Voltage
        End Get
        Set(ByVal value As Double)
            _Voltage = value
        End Set
    End Property
    Public Overrides Function ToString() As String
        ' One comma-separated record: date, position, frequency, current, voltage. Numbers and
        ' dates use the current culture, so the decimal separator can be a comma.
        Return $"{DateRun},{Position},{Frequency},{Current},{Voltage}"
    End Function


End Class
