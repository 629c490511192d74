Imports System.Windows
Imports System.Windows.Media

Namespace Controls.DragDropListView

    ''' <summary>
    ''' Reads and sets the mouse position through the system cursor. Mouse.GetPosition is not
    ''' updated while DragDrop.DoDragDrop runs, the system cursor is.
    ''' </summary>
    Public NotInheritable Class MouseUtilities

        Private Sub New()
        End Sub

        ''' <summary>
        ''' The cursor position relative to the given visual, in its own units.
        ''' </summary>
        Public Shared Function GetMousePosition(relativeTo As Visual) As Point
            Dim screenPosition = System.Windows.Forms.Cursor.Position
            Return relativeTo.PointFromScreen(New Point(screenPosition.X, screenPosition.Y))
        End Function

        ''' <summary>
        ''' Moves the cursor to a screen position in device pixels, as PointToScreen gives it.
        ''' </summary>
        Public Shared Sub SetPosition(screenPosition As Point)
            System.Windows.Forms.Cursor.Position = New System.Drawing.Point(CInt(screenPosition.X), CInt(screenPosition.Y))
        End Sub

    End Class

End Namespace
