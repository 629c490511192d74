''' <summary>
''' Declares the loading window's class, which adds no members of its own.
''' </summary>
Class LoadingWindow

End Class
