' Picks the editor template for an action editor view model by its runtime type, looking up keys
' only in the application's resources.
Imports System
Imports System.Windows
Imports System.Windows.Controls
Imports Zenletix.SpikemarkWPF.ViewModels.SpikemarkActions

Namespace ViewModels.TemplateSelectors
Public Class SpikemarkActionEditorDTS
    Inherits System.Windows.Controls.DataTemplateSelector

#Region "Methods"

    ''' <summary>
    ''' A null item fails every TypeOf test and so throws ArgumentException, as does any unlisted
    ''' type. The container plays no part in the lookup.
    ''' </summary>
    Public Overrides Function SelectTemplate(item As Object, container As DependencyObject) As DataTemplate
        If TypeOf item Is MotorUpdateActionEditorVM Then
            Return Application.Current.FindResource("MotorUpdateActionEditorVmTemplate")
        ElseIf TypeOf item Is MotorMethodActionEditorVM Then
            Return Application.Current.FindResource("MotorMethodActionEditorVmTemplate")
        ElseIf TypeOf item Is PlaybackUpdateActionEditorVM Then
            Return Application.Current.FindResource("PlaybackUpdateActionEditorVmTemplate")
        Else
            Throw New ArgumentException("Invalid action editor")
        End If
    End Function

#End Region

End Class

End Namespace
