' Plain stand-in for the NBug crash-reporting library (not available here): just enough for the WPF
' part to compile; it writes, stores and sends no crash report.
Imports System.Threading.Tasks
Imports System.Windows.Threading

Namespace NBug
    ''' <summary>
    ''' The handlers the application hooks to its unhandled-exception events. They report nothing.
    ''' </summary>
    Public NotInheritable Class Handler

        Public Shared Sub UnhandledException(sender As Object, e As UnhandledExceptionEventArgs)
        End Sub

        Public Shared Sub DispatcherUnhandledException(sender As Object, e As DispatcherUnhandledExceptionEventArgs)
        End Sub

        Public Shared Sub UnobservedTaskException(sender As Object, e As UnobservedTaskExceptionEventArgs)
        End Sub

    End Class
End Namespace
