''' <summary>
''' Wraps a named delegate that turns one sequence of T into another; Filter hands its input
''' straight to that delegate, and the settable Active flag is never read here.
''' </summary>
Public Class Filter(Of T)
    Public Delegate Function FilterFunction(items As IEnumerable(Of T)) As IEnumerable(Of T)
    Public Property Active As Boolean
    Public ReadOnly Property Name As String
    Private ReadOnly _filterFunc As FilterFunction

    Public Sub New(name As String, func As FilterFunction)
        _name = name
        _filterFunc = func
    End Sub

    Public Function Filter(items As IEnumerable(Of T)) As IEnumerable(Of T)
        Return _filterFunc.Invoke(items)
    End Function

End Class
