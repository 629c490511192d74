''' <summary>
''' Virtual clipboard holding the last copied object.
''' </summary>
Public Class SpikemarkClipboard

    Private Shared _instance As SpikemarkClipboard
    ''' <summary>
    ''' _data is Shared, so every instance, including ones made through the public constructor,
    ''' reads and writes one stored object.
    ''' </summary>
    Private Shared _data As Object

    Public Sub New()
    End Sub

    Public Shared ReadOnly Property Instance As SpikemarkClipboard
        Get

            If _instance Is Nothing Then
                _instance = New SpikemarkClipboard
            End If
            Return _instance
        End Get
    End Property
    Public Sub Copy(data As Object)
        _data = data
    End Sub
    Public Function Paste() As Object
        Return _data
    End Function
    Public Sub Clear()
        _data = Nothing
    End Sub
    ''' <summary>
    ''' HasData is false both after Clear and after Nothing was copied.
    ''' </summary>
    Public ReadOnly Property HasData As Boolean
        Get
            Return _data IsNot Nothing
        End Get
    End Property
    ''' <summary>
    ''' DataType reports the run-time type of the stored object, or Nothing when the clipboard is
    ''' empty. This lets callers check the type before casting what Paste returns.
    ''' </summary>
    Public ReadOnly Property DataType As Type
        Get
            If _data IsNot Nothing Then
                Return _data.GetType
            Else
                Return Nothing
            End If
        End Get
    End Property
End Class
