Namespace Exceptions
    ''' <summary>
    ''' Thrown when a file opened as a show or stagehand file is not in a format that can be read.
    ''' </summary>
    Public Class FileFormatException
        Inherits Exception

        Public Sub New()
            MyBase.New("The file is not in a recognised format.")
        End Sub
    End Class
End Namespace
