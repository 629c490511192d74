''' <summary>
''' Jog panel of the handlers that cannot jog the selection; it shows their Message.
''' </summary>
Partial Public Class InvalidJogControl
End Class
