' Clears the application clipboard and then copies the command parameter into it. The command can
' always execute.
Imports System.Windows

Namespace Commands
Public Class CopyCommand : Inherits BaseCommand

    Sub New()

    End Sub

    Public Overrides Sub Execute(ByVal param As Object)
        SpikemarkClipboard.Instance.Clear()
        SpikemarkClipboard.Instance.Copy(param)
    End Sub

    Public Overrides Function CanExecute(ByVal parameter As Object) As Boolean
        Return True
    End Function

End Class
End Namespace
