' Builds the four spike command objects and links each to a WPF RoutedUICommand through
' BrararenCommands.RegisterCommand, so routed calls from the UI reach the ICommand objects. Each
' routed command has an execute handler that forwards e.Parameter to the matching ICommand. Its
' can-execute handler copies that command's answer into the event args. The routed command fields
' are Shared, while the ICommand objects belong to this instance and share its stagehand list,
' selection manager and authorization provider.
Imports System.Windows
Imports System.Windows.Input
Imports Zenletix.SpikemarkCore
Imports Zenletix.SpikemarkWPF.ViewModels
Imports Zenletix.SpikemarkWPF.ViewModels.Movements
Imports Zenletix.SpikemarkWPF.ViewModels.Stagehands
Imports PostSharp.Patterns.Diagnostics

Namespace Commands.SpikeCommands
''' <summary>
''' Kept out of PostSharp's logging aspect.
''' </summary>
<Log(AttributeExclude:=True)>
Public Class SpikeCommands
    Private ReadOnly _stagehandSource As IList(Of StagehandVM)
    Private ReadOnly _selectionManager As IStagehandSelectionManager
    Private ReadOnly _authProvider As IAuthorizationProvider
    Public Sub New(authProvider As IAuthorizationProvider, stagehandSource As IList(Of StagehandVM), selectionManager As IStagehandSelectionManager)
        _stagehandSource = stagehandSource
        _selectionManager = selectionManager
        _authProvider = authProvider
        ' Created first so that the handlers registered below have commands to forward to.
        Me.DeleteSpikeCmd = New DeleteSpikeCommand(_stagehandSource)
        Me.AddSpikeCmd = New AddNewSpikeCommand()
        Me.MultiAddSpikeCmd = New MultiAddNewSpikeCommand(_authProvider, _selectionManager)
        Me.MultiDeleteSpikeCmd = New MultiDeleteSpikeCommand(_authProvider, _selectionManager, _stagehandSource)

        ' Each call passes a Shared field, an internal name, a display text, Nothing, and this
        ' instance's execute and can-execute handlers. The two Add commands share one display
        ' text, and so do the two Delete commands.
        BrararenCommands.RegisterCommand(_deleteSpike, "DeleteSpike", "Delete Spike", Nothing, AddressOf ExecuteDeleteSpike, AddressOf CanExecuteDeleteSpike)
        BrararenCommands.RegisterCommand(_addSpike, "AddSpike", "Add Spike", Nothing, AddressOf ExecuteAddSpike, AddressOf CanExecuteAddSpike)
        BrararenCommands.RegisterCommand(_multiAddSpike, "MultiAddSpike", "Add Spike", Nothing, AddressOf ExecuteMultiAddSpike, AddressOf CanExecuteMultiAddSpike)
        BrararenCommands.RegisterCommand(_multiDeleteSpike, "MultiDeleteSpike", "Delete Spike", Nothing, AddressOf ExecuteMultiDeleteSpike, AddressOf CanExecuteMultiDeleteSpike)

    End Sub

#Region "Spike Commands"
	Public Property DeleteSpikeCmd As ICommand
	Private Shared _deleteSpike As RoutedUICommand
	Public ReadOnly Property DeleteSpike As RoutedUICommand
		Get
			Return _deleteSpike
		End Get
	End Property

    Public Sub ExecuteDeleteSpike(sender As Object, e As Input.ExecutedRoutedEventArgs)
        DeleteSpikeCmd.Execute(e.Parameter)
    End Sub
    ''' <summary>
    ''' Marking the event handled stops further routing, so this answer is final for the delete
    ''' command.
    ''' </summary>
    Public Sub CanExecuteDeleteSpike(sender As Object, e As Input.CanExecuteRoutedEventArgs)
        e.CanExecute = DeleteSpikeCmd.CanExecute(e.Parameter)
        e.Handled = True
    End Sub

    Public Property AddSpikeCmd As ICommand
	Private Shared _addSpike As RoutedUICommand
	Public ReadOnly Property AddSpike As RoutedUICommand
		Get
			Return _addSpike
		End Get
	End Property
	Public Sub ExecuteAddSpike(sender As Object, e As Input.ExecutedRoutedEventArgs)
        AddSpikeCmd.Execute(e.Parameter)
    End Sub
    Public Sub CanExecuteAddSpike(sender As Object, e As Input.CanExecuteRoutedEventArgs)
        e.CanExecute = AddSpikeCmd.CanExecute(e.Parameter)
        e.Handled = True
    End Sub

    ''' <summary>
    ''' Private, unlike the single-spike command properties, so only the routed MultiAddSpike
    ''' handlers reach it.
    ''' </summary>
    Private Property MultiAddSpikeCmd As ICommand
	Private Shared _multiAddSpike As RoutedUICommand
	Public ReadOnly Property MultiAddSpike As RoutedUICommand
		Get
			Return _multiAddSpike
		End Get
	End Property
	Public Sub ExecuteMultiAddSpike(sender As Object, e As Input.ExecutedRoutedEventArgs)
        MultiAddSpikeCmd.Execute(e.Parameter)
    End Sub
    Public Sub CanExecuteMultiAddSpike(sender As Object, e As Input.CanExecuteRoutedEventArgs)
        e.CanExecute = MultiAddSpikeCmd.CanExecute(e.Parameter)
        e.Handled = True
    End Sub

    Private Property MultiDeleteSpikeCmd As ICommand

	Private Shared _multiDeleteSpike As RoutedUICommand
	Public ReadOnly Property MultiDeleteSpike As RoutedUICommand
		Get
			Return _multiDeleteSpike
		End Get
	End Property
	''' <summary>
	''' e.Parameter goes straight to MultiDeleteSpikeCommand, which casts it to AggregateSpike.
	''' </summary>
	Public Sub ExecuteMultiDeleteSpike(sender As Object, e As Input.ExecutedRoutedEventArgs)
        MultiDeleteSpikeCmd.Execute(e.Parameter)
    End Sub
    Public Sub CanExecuteMultiDeleteSpike(sender As Object, e As Input.CanExecuteRoutedEventArgs)
        e.CanExecute = MultiDeleteSpikeCmd.CanExecute(e.Parameter)
        e.Handled = True
    End Sub
#End Region

End Class
End Namespace
