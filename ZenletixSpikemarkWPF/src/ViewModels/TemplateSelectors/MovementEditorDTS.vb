' Picks the editor template for a movement editor view model by its runtime type, looking up the
' key from the container so that element-tree and application resources are both searched.
Imports System
Imports System.Windows
Imports System.Windows.Controls
Imports Zenletix.SpikemarkWPF.ViewModels.Movements
Imports Zenletix.SpikemarkCore

Namespace ViewModels.TemplateSelectors
Public Class MovementEditorDTS
    Inherits System.Windows.Controls.DataTemplateSelector

#Region "Methods"

    ''' <summary>
    ''' The checks run in order, so a type passing more than one test gets the first template. A
    ''' null item gets the empty template, any other type throws ArgumentException, and a missing
    ''' key throws from FindResource.
    ''' </summary>
    Public Overrides Function SelectTemplate(item As Object, container As DependencyObject) As System.Windows.DataTemplate
        Dim host As FrameworkElement = CType(container, FrameworkElement)
        If item Is Nothing Then
            Return host.FindResource("EmptyCueMovementEditorTemplate")
        ElseIf TypeOf item Is MotorMovementEditorVM Then
            Return host.FindResource("MotorMovementEditorTemplate")
        ElseIf TypeOf item Is FxMovementEditorVM Then
            Return host.FindResource("FxMovementEditorTemplate")
        ElseIf TypeOf item Is ModbusMovementEditorVM Then
            Return host.FindResource("ModbusMovementEditorTemplate")
        ElseIf TypeOf item Is UdpMessengerMovementEditorVM Then
            Return host.FindResource("UdpMovementEditorTemplate")
        ElseIf TypeOf item Is OscMessengerMovementEditorVM Then
            Return host.FindResource("OscMovementEditorTemplate")
        Else
            Throw New ArgumentException("Invalid child movement")
        End If
    End Function

#End Region

End Class

End Namespace
