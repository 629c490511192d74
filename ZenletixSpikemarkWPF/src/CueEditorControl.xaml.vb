' Puts keyboard focus in the TxtCueNumber box from a Loaded handler; the control has no other
' code.
Imports System.Windows
Imports ZENLETIX.Logging
Imports SpikemarkCore

Public Class CueEditorControl

    Private Sub Window_Loaded(sender As Object, e As RoutedEventArgs)
        TxtCueNumber.Focus()
    End Sub

#Region "Commands"
#End Region


#Region "Class"

#End Region

End Class
