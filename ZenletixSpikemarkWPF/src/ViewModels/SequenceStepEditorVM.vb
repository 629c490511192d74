Imports System.Windows.Controls

Namespace ViewModels
    ''' <summary>
    ''' Editor of one sequence step, shown in the movement editor window through a
    ''' SequenceStepEditorControl. The step keeps no values of its own that the editor changes, so
    ''' saving, cancelling and deleting leave it as it is.
    ''' </summary>
    Public Class SequenceStepEditorVM
        Inherits BaseGoableEditorVM

        Public Sub New(sequenceStepVM As SequenceStepVM)
            MyBase.New(sequenceStepVM)
        End Sub

        Public Overrides Sub SaveChanges()
        End Sub

        Public Overrides Sub CancelChanges()
        End Sub

        Public Overrides Sub Delete()
        End Sub

        Public Overrides Function GetEditorControl() As ContentControl
            Dim newControl As New SequenceStepEditorControl
            newControl.DataContext = Me
            Return newControl
        End Function
    End Class
End Namespace
