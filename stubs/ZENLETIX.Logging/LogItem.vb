' Stand-in for the ZENLETIX.Logging library (not available): one entry of the activity log,
' written from the callers in the three parts (New LogItem(sender, message[, severity]), and the
' ID, Message, Severity and Subject that the log viewer's sorters read).
Imports System.Diagnostics
Imports System.Threading

Namespace ZENLETIX.Logging

    ''' <summary>
    ''' One log entry. IDs rise in the order the entries are made, so sorting by ID sorts by time.
    ''' </summary>
    Public Class LogItem

        Private Shared _lastId As Long

        Private ReadOnly _id As Long
        Private ReadOnly _subject As String
        Private ReadOnly _message As String
        Private ReadOnly _severity As TraceEventType

        ''' <summary>
        ''' The subject is the sender's text: a string sender as it is, any other sender through
        ''' ToString (commands return their names there).
        ''' </summary>
        Public Sub New(sender As Object, message As String, Optional severity As TraceEventType = TraceEventType.Information)
            _id = Interlocked.Increment(_lastId)
            If sender IsNot Nothing Then _subject = sender.ToString()
            _message = message
            _severity = severity
        End Sub

        Public ReadOnly Property ID As Long
            Get
                Return _id
            End Get
        End Property

        Public ReadOnly Property Subject As String
            Get
                Return _subject
            End Get
        End Property

        Public ReadOnly Property Message As String
            Get
                Return _message
            End Get
        End Property

        Public ReadOnly Property Severity As TraceEventType
            Get
                Return _severity
            End Get
        End Property

    End Class

End Namespace
