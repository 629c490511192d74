' Stands in as an editor view model when there is nothing to edit: the base receives Nothing, the
' playback color is transparent, the label is empty, and saving, cancelling and deleting do
' nothing.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media

Namespace ViewModels
    Public Class NullGoableEditorVM
        Inherits BaseGoableEditorVM

        Public Sub New()
            MyBase.New(Nothing)
        End Sub

        Public Overrides ReadOnly Property PlaybackColor As Brush
            Get
                Return Brushes.Transparent
            End Get
        End Property

        Public Overrides ReadOnly Property PlaybackLabel As String
            Get
                Return ""
            End Get
        End Property

        Public Overrides Function GetEditorControl() As ContentControl
            ' Each call builds a new control instance rather than reusing one.
            Return New NullGoableEditorControl
        End Function

        Public Overrides Sub SaveChanges()

        End Sub

        Public Overrides Sub CancelChanges()
            'Do nothing
        End Sub

        Public Overrides Sub Delete()
            'do nothing
        End Sub

    End Class
End Namespace
