' Lets the user configure a single OSC input trigger. The trigger passed to the constructor
' becomes the DataContext for the XAML bindings. The enable and disable buttons call Connect and
' Disconnect on that trigger's TriggerConnection.
Imports System.Windows

Public Class OSCInputTriggerConfig
    
#Region "Fields"

    Private _inputTrigger As SpikemarkCore.InputTriggers.OSCInputTrigger

#End Region

#Region "Constructors"

    Public Sub New(inputTrigger As SpikemarkCore.InputTriggers.OSCInputTrigger)

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        _inputTrigger = inputTrigger
        Me.DataContext = _inputTrigger
    End Sub

#End Region

#Region "Methods"

    Private Sub DisableInputTrigger_Click(sender As Object, e As RoutedEventArgs)
        _inputTrigger.TriggerConnection.Disconnect()
    End Sub

    Private Sub EnableInputTrigger_Click(sender As Object, e As RoutedEventArgs)
        _inputTrigger.TriggerConnection.Connect()
    End Sub

#End Region

End Class
