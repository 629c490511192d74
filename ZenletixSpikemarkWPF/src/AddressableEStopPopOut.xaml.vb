''' <summary>
''' Declares the code-behind class, which adds no members of its own.
''' </summary>
Public Class AddressableEStopPopOut
End Class
