' Picks the editor template for a trigger editor view model by its runtime type, using the
' application's resources.
Imports System
Imports System.Windows
Imports System.Windows.Controls
Imports Zenletix.SpikemarkWPF.ViewModels.Triggers

Namespace ViewModels.TemplateSelectors
Public Class TriggerEditorDTS
    Inherits System.Windows.Controls.DataTemplateSelector

#Region "Methods"

    ''' <summary>
    ''' The templates must be defined at application level, because every lookup goes through
    ''' Application.Current rather than the container's element tree. A null item or an unlisted
    ''' editor type throws ArgumentException.
    ''' </summary>
    Public Overrides Function SelectTemplate(item As Object, container As DependencyObject) As DataTemplate

        Dim host As FrameworkElement = CType(container, FrameworkElement)

        If TypeOf item Is DelayTriggerEditorVM Then
            Return Application.Current.FindResource("DelayTriggerEditorVmTemplate")
        ElseIf TypeOf item Is StateTriggerEditorVM Then
            Return Application.Current.FindResource("StateTriggerEditorVmTemplate")
        ElseIf TypeOf item Is PositionTriggerEditorVM Then
            Return Application.Current.FindResource("PositionTriggerEditorVmTemplate")
        ElseIf TypeOf item Is FxInputTriggerEditorVM Then
            Return Application.Current.FindResource("FxInputTriggerEditorVmTemplate")
        Else
            Throw New ArgumentException("Invalid trigger editor")
        End If
    End Function

#End Region

End Class
End Namespace
