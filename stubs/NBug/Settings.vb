' Plain stand-in for the NBug crash-reporting library (not available here): just enough for the WPF
' part to compile; it writes, stores and sends no crash report.
Imports NBug.Enums

Namespace NBug
    ''' <summary>
    ''' The settings the application sets. They are only held; no report is made from them.
    ''' </summary>
    Public NotInheritable Class Settings

        Public Shared Property UIMode As UIMode

        Public Shared Property WriteLogToDisk As Boolean

        Public Shared Property SleepBeforeSend As Integer

        Public Shared Property StoragePath As String

        Public Shared Property ReleaseMode As Boolean

        ''' <summary>
        ''' Would add a place to send reports to; the stand-in sends nothing, so it keeps none.
        ''' </summary>
        Public Shared Sub AddDestinationFromConnectionString(connectionString As String)
        End Sub

    End Class
End Namespace
