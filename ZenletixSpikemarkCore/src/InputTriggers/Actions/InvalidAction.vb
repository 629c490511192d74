Imports Zenletix.SpikemarkCore.OpenSoundControl
Imports Zenletix.SpikemarkCore.InputTriggers.Actions.Responses

Namespace InputTriggers.Actions
	''' <summary>
	''' Invalid action to replace those that don't exist within the current application state.
	''' </summary>
	Public Class InvalidAction

		Implements IInputTriggerAction

		''' <summary>
		''' Gets or sets the next action to be called in the action chain.
		''' </summary>
		Public Property NextAction As IInputTriggerAction Implements IInputTriggerAction.NextAction

		''' <summary>
		''' Gets or sets whether the action is active.
		''' </summary>
		Public Property IsEnabled As Boolean Implements IInputTriggerAction.IsEnabled

		''' <summary>
		''' Determins whether the action can handle an OSC message.
		''' </summary>
		''' <param name="oscMsg">OSC message that triggers this input.</param>
		''' <returns>
		''' Always true.
		''' </returns>
		Public Function CanHandleOSC(oscMsg As Message) As Boolean Implements IInputTriggerAction.CanHandleOSC

			' Claims every message. Wherever it is reached in a chain, no later action sees the
			' message.
			Return True
		End Function

		''' <summary>
		''' Handes a recieved OSC message.
		''' </summary>
		''' <param name="oscMsg">OSC message to process with this action.</param>
		''' <returns>
		''' Returns a response status object.
		''' </returns>
		Public Function HandleOSC(oscMsg As Message) As Responses.IActionResponseMessage Implements IInputTriggerAction.HandleOSC

			' The message content is ignored; every call yields the same failure reply.
			Return Me.Execute(Nothing)
		End Function

		''' <summary>
		''' Determines whether a parameter can be used as an argument.
		''' </summary>
		''' <param name="param">Aguments need to execute method.</param>
		''' <returns>
		''' Always true.
		''' </returns>
		Public Function CanExecute(param As Object) As Boolean Implements IInputTriggerAction.CanExecute

			' No argument is checked, because Execute never reads it.
			Return True
		End Function

		''' <summary>
		''' Executes this action. This only reports an invalid message.
		''' </summary>
		''' <param name="param">Parameters require to execute an action.</param>
		Public Function Execute(param As Object) As IActionResponseMessage Implements IInputTriggerAction.Execute

			' Success is False, so the sender learns the message was not acted on.
			Return New OSCResponseMessage(False, "Invalid message.")
		End Function

	End Class
End Namespace
