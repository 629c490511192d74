Namespace Controls.CueList
''' <summary>
''' Editor of a UDP messenger movement: the message it sends. The view model is the DataContext.
''' </summary>
Public Class UdpMessengerMovementEditorControl
End Class
End Namespace
