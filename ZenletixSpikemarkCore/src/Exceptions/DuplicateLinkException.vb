Namespace Exceptions
    ''' <summary>
    ''' Thrown when a cue link is added for a parent and child cue that are already linked.
    ''' </summary>
    Public Class DuplicateLinkException
        Inherits Exception

        Public Sub New()
            MyBase.New("A link between these cues already exists.")
        End Sub
    End Class
End Namespace
