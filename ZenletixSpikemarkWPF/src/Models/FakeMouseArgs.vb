Imports System.Windows
Imports System.Windows.Input


Namespace Models
Public Class FakeMouseArgs
    Implements ICCIMouseArgs
    Private _point As Point

    Public Property Handled As Boolean Implements ICCIMouseArgs.Handled

    ''' needed for a fakemousemove

    ''' these members are not needed for all tests, but they are needed for some tests

    Public Property LeftButton As MouseButtonState Implements ICCIMouseArgs.LeftButton

    Public Property RightButton As MouseButtonState Implements ICCIMouseArgs.RightButton

    Public Property RawMouseButtonEventArgs As MouseButtonEventArgs Implements ICCIMouseArgs.RawMouseButtonEventArgs

    Public Property RawMouseEventArgs As MouseEventArgs Implements ICCIMouseArgs.RawMouseEventArgs

    ''' X and Y are the desired coordinates

    Public Sub New()
        ' Starts at the origin (0,0) until SetPoint moves it.
        MyClass.New(0, 0)
    End Sub


    Public Sub New(x As Double, y As Double)
        _point = New Point(x, y)
    End Sub

    ''' <summary>
    ''' relativeTo is ignored, so every element sees the same stored point and tests set positions
    ''' directly.
    ''' </summary>
    Public Function GetPosition(relativeTo As IInputElement) As Point Implements ICCIMouseArgs.GetPosition


        Return _point
    End Function

    ''' <summary>
    ''' Lets one instance simulate a moving pointer between calls.
    ''' </summary>
    Public Sub SetPoint(x As Double, y As Double)
        _point = New Point(x, y)
    End Sub
End Class
End Namespace
