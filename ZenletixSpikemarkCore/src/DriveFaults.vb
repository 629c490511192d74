''' <summary>
''' One entry of a drive's fault history: the fault text, when it was read and the cue that was
''' selected then (Integer.MinValue when none was).
''' </summary>
Public Class DriveFaults
    Public Sub New(fault As String, timeStamp As Date, cueNumber As Integer, Optional visible As Boolean = True)
        _Fault = fault
        _TimeStamp = timeStamp
        _CueNumber = cueNumber
        _Visable = visible
    End Sub

    Public ReadOnly Property Fault As String
    Public ReadOnly Property TimeStamp As Date
    Public ReadOnly Property CueNumber As Integer
    Public ReadOnly Property Visable As Boolean

    Overrides Function ToString() As String
        Return $"{Me.TimeStamp} - {Me.Fault} in cue {Me.CueNumber}"
    End Function
End Class
