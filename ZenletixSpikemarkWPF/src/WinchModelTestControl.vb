Imports System.Windows
Imports System.Windows.Media.Media3D

''' <summary>
''' Declares a class with no members, so it has only what it inherits from Object.
''' </summary>
Public Class WinchModelTestControl

End Class
