''' <summary>
''' One entry of a drive's fault history: the fault text, when it was read and the cue that was
''' selected then (Integer.MinValue when none was).
''' </summary>
Public Class DriveFaults
    Public Sub New(fault1 As String, timeStamp1 As Date, cueNumber1 As Integer, Optional visable1 As Boolean = True)
        _Fault = fault1
        _TimeStamp = timeStamp1
        _CueNumber = cueNumber1
        _Visable = visable1
    End Sub

    Public ReadOnly Property Fault As String
    Public ReadOnly Property TimeStamp As Date
    Public ReadOnly Property CueNumber As Integer
    Public ReadOnly Property Visable As Boolean

    Overrides Function ToString() As String
        Return $"{Me.TimeStamp} - {Me.Fault} in cue {Me.CueNumber}"
    End Function
End Class
