Imports System.Windows

Namespace Models

    ''' <summary>
    ''' Class representing copy of FrameworkElement's data and UI attributes.
    ''' It breaks actual link to the object so the attributes can be altered independently.
    ''' </summary>
    Public Class FrameworkElementData

        Public Sub New()

        End Sub

        ''' <summary>
        ''' If the sender is not a FrameworkElement, all three properties stay Nothing. DataContext
        ''' and Tag are read once, here.
        ''' </summary>
        Public Sub New(sender As Object)
            Me.Element = TryCast(sender, FrameworkElement)
            If Me.Element IsNot Nothing Then
                Me.DataContext = Me.Element.DataContext
                Me.Tag = Me.Element.Tag
            End If
        End Sub

        Public Property DataContext As Object
        Public Property Tag As Object
        Public Property Element As FrameworkElement

    End Class
End Namespace
