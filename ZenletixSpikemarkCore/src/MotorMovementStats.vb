Imports System.Collections.ObjectModel

''' <summary>
''' The current and frequency readings logged during one run of a movement, with the extremes of
''' the current.
''' </summary>
Public Class MotorMovementStats
    Public Sub New(amps As IEnumerable(Of Amperage), hertz As IEnumerable(Of Hertz))
        _AmpDataPoints = New ObservableCollection(Of Amperage)(amps)
        _HertzDataPoints = New ObservableCollection(Of Hertz)(hertz)
    End Sub

    Public ReadOnly Property AmpDataPoints As ObservableCollection(Of Amperage)
    Public ReadOnly Property HertzDataPoints As ObservableCollection(Of Hertz)

    ''' <summary>
    ''' The largest reading; with no readings the smallest sentinel, so any reading beats it.
    ''' </summary>
    Public ReadOnly Property MaxAmps As Amperage
        Get
            If AmpDataPoints.Count = 0 Then Return Amperage.MakeMin()
            Return AmpDataPoints.OrderByDescending(Function(a) a.Value).First()
        End Get
    End Property

    Public ReadOnly Property MinAmps As Amperage
        Get
            If AmpDataPoints.Count = 0 Then Return Amperage.MakeMax()
            Return AmpDataPoints.OrderBy(Function(a) a.Value).First()
        End Get
    End Property
End Class
