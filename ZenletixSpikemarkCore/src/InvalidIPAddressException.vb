''' <summary>
''' Exception for when the system tries to set an ip address that can not be parsed accurately
''' </summary>
Public Class InvalidIPAddressException
    Inherits Exception
End Class
