Imports Zenletix.SpikemarkCore
Imports System.Windows.Input

Namespace Commands.StagehandCreationCommands
''' <summary>
''' Routed creation commands for the show. All of them add to the same stagehand collection, and
''' each routed handler forwards to its private ICommand.
''' </summary>
Public Class StagehandCreationCommands

    ''' <summary>
    ''' Each of the five ICommands built in the constructor receives this same collection, and
    ''' ReadOnly keeps it fixed to the one passed in.
    ''' </summary>
    Private ReadOnly _stagehandSource As SpikemarkCore.StagehandCollection

    ''' <summary>
    ''' These five commands are private, so WPF reaches them only through the routed Execute and
    ''' CanExecute handlers below.
    ''' </summary>
    Private Property AddMotorCmd As ICommand
    Private Property AddFxCmd As ICommand
    Private Property AddModbusEffectCmd As ICommand
    Private Property AddUdpMessengerCmd As ICommand
    Private Property AddOscMessengerCmd As ICommand

    ''' <summary>
    ''' stagehandSource is not checked here. It is stored and passed unchanged to every add command.
    ''' </summary>
    Public Sub New(ByVal stagehandSource As StagehandCollection)
        _stagehandSource = stagehandSource

        ' Create the ICommands before registration so the handlers never see an unset command.
        AddMotorCmd = New AddMotorCommand(_stagehandSource)
        AddFxCmd = New AddFxCommand(_stagehandSource)
        AddModbusEffectCmd = New AddModbusEffectCommand(_stagehandSource)
        AddUdpMessengerCmd = New AddUdpMessengerCommand(_stagehandSource)
        AddOscMessengerCmd = New AddOscMessengerCommand(_stagehandSource)

        ' Only Add Motor (Ctrl+M) and Add FX (Ctrl+F) get keyboard shortcuts. The Modbus, UDP and
        ' OSC commands register with no gesture.
        Dim gesture As KeyGesture = New KeyGesture(Key.M, ModifierKeys.Control)
        ' Each call passes the shared routed-command field together with an internal name, display
        ' text, an optional gesture and two handlers bound to this instance.
        BrararenCommands.RegisterCommand(_addMotor, "AddMotor", "Add Motor", gesture, AddressOf ExecuteAddMotor, AddressOf CanExecuteAddMotor)
        gesture = New KeyGesture(Key.F, ModifierKeys.Control)
        BrararenCommands.RegisterCommand(_addFx, "AddFx", "Add Stagehand FX", gesture, AddressOf ExecuteAddFx, AddressOf CanExecuteAddFx)
        BrararenCommands.RegisterCommand(_addModbusEffect, "AddModbusEffect", "Add Modbus Effect", Nothing, AddressOf ExecuteAddModbusEffect, AddressOf CanExecuteAddModbusEffect)
        BrararenCommands.RegisterCommand(_addUdpMessenger, "AddUdpMessenger", "Add UDP Messenger", Nothing, AddressOf ExecuteAddUdpMessenger, AddressOf CanExecuteAddUdpMessenger)
        BrararenCommands.RegisterCommand(_addOscMessenger, "AddOscMessenger", "Add OSC Messenger", Nothing, AddressOf ExecuteAddOscMessenger, AddressOf CanExecuteAddOscMessenger)
    End Sub

#Region "AddMotor Command Parameters"

    ''' <summary>
    ''' Returns the shared field, so every instance of this class exposes the same routed command.
    ''' </summary>
    Public ReadOnly Property AddMotor As RoutedUICommand
        Get
            Return _addMotor
        End Get
    End Property
    ''' <summary>
    ''' Shared, so every instance refers to the same routed command field.
    ''' </summary>
    Private Shared _addMotor As RoutedUICommand

    ''' <summary>
    ''' Runs when the routed AddMotor command reaches a binding that uses this handler.
    ''' </summary>
    Public Sub ExecuteAddMotor(sender As Object, e As ExecutedRoutedEventArgs)
        ' The parameter is forwarded untouched. Any checks on it belong to AddMotorCommand.
        Me.AddMotorCmd.Execute(e.Parameter)
    End Sub

    ''' <summary>
    ''' WPF calls this to decide whether Add Motor is enabled. The answer comes entirely from
    ''' AddMotorCommand.CanExecute.
    ''' </summary>
    Public Sub CanExecuteAddMotor(sender As Object, e As CanExecuteRoutedEventArgs)
        e.CanExecute = Me.AddMotorCmd.CanExecute(e.Parameter)
        ' Handled stops the CanExecute query from routing to parent elements.
        e.Handled = True
    End Sub

#End Region

#Region "AddFx Command Parameters"

    ''' <summary>
    ''' Same pattern as AddMotor: this property exposes the shared field passed to RegisterCommand.
    ''' </summary>
    Public ReadOnly Property AddFx As RoutedUICommand
        Get
            Return _addFx
        End Get
    End Property
    ''' <summary>
    ''' Besides this declaration, the only mention of this field in the class is its use in the
    ''' RegisterCommand call in the constructor.
    ''' </summary>
    Private Shared _addFx As RoutedUICommand

    ''' <summary>
    ''' Forwards the routed parameter to AddFxCommand without checking it.
    ''' </summary>
    Public Sub ExecuteAddFx(sender As Object, e As ExecutedRoutedEventArgs)
        Me.AddFxCmd.Execute(e.Parameter)
    End Sub

    ''' <summary>
    ''' Marks the query handled, so an ancestor's handler never overrides this answer.
    ''' </summary>
    Public Sub CanExecuteAddFx(sender As Object, e As CanExecuteRoutedEventArgs)
        e.CanExecute = Me.AddFxCmd.CanExecute(e.Parameter)
        e.Handled = True
    End Sub

#End Region

#Region "AddModbusEffect Command Parameters"

    ''' <summary>
    ''' No gesture was registered for this command, so it runs only through whatever invokes it
    ''' directly.
    ''' </summary>
    Public ReadOnly Property AddModbusEffect As RoutedUICommand
        Get
            Return _addModbusEffect
        End Get
    End Property
    Private Shared _addModbusEffect As RoutedUICommand

    ''' <summary>
    ''' Forwards the routed parameter unchanged to AddModbusEffectCommand.
    ''' </summary>
    Public Sub ExecuteAddModbusEffect(sender As Object, e As ExecutedRoutedEventArgs)
        Me.AddModbusEffectCmd.Execute(e.Parameter)
    End Sub

    ''' <summary>
    ''' Enabled state follows AddModbusEffectCommand.CanExecute for the same parameter.
    ''' </summary>
    Public Sub CanExecuteAddModbusEffect(sender As Object, e As CanExecuteRoutedEventArgs)
        e.CanExecute = Me.AddModbusEffectCmd.CanExecute(e.Parameter)
        e.Handled = True
    End Sub

#End Region

#Region "AddUdpMessenger Command Parameters"

    Public ReadOnly Property AddUdpMessenger As RoutedUICommand
        Get
            Return _addUdpMessenger
        End Get
    End Property
    Private Shared _addUdpMessenger As RoutedUICommand

    ''' <summary>
    ''' Forwards the routed parameter unchanged to AddUdpMessengerCommand.
    ''' </summary>
    Public Sub ExecuteAddUdpMessenger(sender As Object, e As ExecutedRoutedEventArgs)
        Me.AddUdpMessengerCmd.Execute(e.Parameter)
    End Sub

    ''' <summary>
    ''' Enabled state follows AddUdpMessengerCommand.CanExecute, and the query stops routing here.
    ''' </summary>
    Public Sub CanExecuteAddUdpMessenger(sender As Object, e As CanExecuteRoutedEventArgs)
        e.CanExecute = Me.AddUdpMessengerCmd.CanExecute(e.Parameter)
        e.Handled = True
    End Sub

#End Region

#Region "AddOscMessenger Command Parameters"

    Public ReadOnly Property AddOscMessenger As RoutedUICommand
        Get
            Return _addOscMessenger
        End Get
    End Property
    Private Shared _addOscMessenger As RoutedUICommand

    ''' <summary>
    ''' Forwards the routed parameter unchanged to AddOscMessengerCommand.
    ''' </summary>
    Public Sub ExecuteAddOscMessenger(sender As Object, e As ExecutedRoutedEventArgs)
        Me.AddOscMessengerCmd.Execute(e.Parameter)
    End Sub

    ''' <summary>
    ''' Enabled state follows AddOscMessengerCommand.CanExecute, and setting Handled ends routing of
    ''' the query.
    ''' </summary>
    Public Sub CanExecuteAddOscMessenger(sender As Object, e As CanExecuteRoutedEventArgs)
        e.CanExecute = Me.AddOscMessengerCmd.CanExecute(e.Parameter)
        e.Handled = True
    End Sub

#End Region

End Class
End Namespace
