''' <summary>
''' Current reading with the time and position it was taken at. The raw value is scaled by the
''' drive's output current conversion, as Hertz does for frequency.
''' </summary>
Public Class Amperage
    Public Sub New(value As Integer, timeStamp As Date, position As Integer)
        _value = value * MitsubishiConversions.OUTPUT_CURRENT_CONVERSION
        _TimeStamp = timeStamp
        _Position = position
        ' Integer.MinValue marks a reading that belongs to no cue.
        _CueNumber = Integer.MinValue
    End Sub
    Public Sub New(value As Double, timeStamp As Date, position As Integer, cueNumber As Integer)
        _value = value * MitsubishiConversions.OUTPUT_CURRENT_CONVERSION
        _TimeStamp = timeStamp
        _CueNumber = cueNumber
        _Position = position
    End Sub
    ''' <summary>
    ''' Sentinel readings built from the Integer extremes, stamped with the current time at position
    ''' 0.
    ''' </summary>
    Public Shared Function MakeMax() As Amperage
        Return New Amperage(Integer.MaxValue, Date.Now, 0)
    End Function
    Public Shared Function MakeMin() As Amperage
        Return New Amperage(Integer.MinValue, Date.Now, 0)
    End Function
    Public ReadOnly Property Value As Double
    Public ReadOnly Property TimeStamp As Date
    Public ReadOnly Property Position As Integer
    Public ReadOnly Property CueNumber As Integer

    Overrides Function ToString() As String
        Return $"{Me.TimeStamp} - {Me.Value} A at {Me.Position} in cue {Me.CueNumber}"
    End Function
End Class
