Imports System.Text.RegularExpressions

Namespace InputTriggers.Actions
	''' <summary>
	''' A base class for IInputTriggerActions that convert OSC messages into action data, decide whether to execute, and then execute. Non-OSC control actions should
	''' be based on BaseInputTriggerAction instead.
	''' </summary>
	Public MustInherit Class BaseOSCAction
		Inherits BaseComponent
		Implements IInputTriggerAction


		''' <summary>
		''' Set by each subclass constructor. Regex.IsMatch succeeds on a match anywhere in the
		''' address unless the pattern anchors itself.
		''' </summary>
		Protected _oscAddressPattern As String

		''' <summary>
		''' The next action in the chain of responsibility (or Nothing if it is the last)
		''' </summary>
		''' <value></value>
		''' <returns></returns>
		''' <remarks></remarks>
		Public Property NextAction() As IInputTriggerAction Implements IInputTriggerAction.NextAction
			Get
				Return Me._NextAction
			End Get
			Set(value As IInputTriggerAction)
				Me._NextAction = value
			End Set
		End Property
		Private _NextAction As IInputTriggerAction

		#Region "IsEnabled property"

		Private _isEnabled As Boolean = True

		''' <summary>
		''' Indicates whether this action is enabled at a system level.
		''' </summary>
		''' <value></value>
		''' <returns></returns>
		''' <remarks></remarks>
		Public Property IsEnabled() As Boolean Implements IInputTriggerAction.IsEnabled
			Get
				Return Me._isEnabled
			End Get
			Set(value As Boolean)
				If value <> Me._isEnabled Then
					Me._isEnabled = value
					Me.NotifyPropertyChanged()
				End If
			End Set
		End Property
		#End Region


		''' <summary>
		''' Handles an OSC message, processing it against this action first, then passing it on as necessary
		''' </summary>
		''' <param name="oscMsg"></param>
		''' <returns></returns>
		''' <remarks></remarks>
		Public Function HandleOSC(oscMsg As OpenSoundControl.Message) As Responses.IActionResponseMessage Implements IInputTriggerAction.HandleOSC
			' This action consumes the message only if both the match and CanExecute pass.
			' Otherwise, including when disabled, the message always goes to NextAction.
			If Me.CanHandleOSC(oscMsg) Then
				' Then, pack the packet data
				Dim actionData As ActionData = Me.PackOSCActionData(oscMsg)


				If Me.CanExecute(actionData) Then
					' the action should be executed and the chain ended.
					Return Me.Execute(actionData)
				End If
			End If

			' Otherwise, pass the message on to the next link in the chain
			If Me.NextAction Is Nothing Then Return Nothing
			Return Me.NextAction.HandleOSC(oscMsg)
		End Function

		''' <summary>
		''' Determines whether the action can be executed with the given parameter package
		''' </summary>
		''' <param name="param"></param>
		''' <returns></returns>
		''' <remarks></remarks>
		Public Overridable Function CanExecute(param As Object) As Boolean Implements IInputTriggerAction.CanExecute
			' Base rule for every subclass: a non-Nothing parameter and the enabled flag.
			' Subclasses call this first, then add lookups.
			If param Is Nothing Then Return False

			Return Me.IsEnabled
		End Function

		''' <summary>
		''' Determines whether the OSC message can be handled by this action as a consequence of whether it matches address and whether its argumetns match, etc.
		''' </summary>
		''' <param name="oscMsg"></param>
		''' <returns></returns>
		''' <remarks></remarks>
		Public Overridable Function CanHandleOSC(oscMsg As OpenSoundControl.Message) As Boolean Implements IInputTriggerAction.CanHandleOSC
			' Test whether this action can handle this incoming message
			If Not Me.CheckOSCArguments(oscMsg) Then Return False

			' Arguments are checked before the address pattern is evaluated.
			Return Regex.IsMatch(oscMsg.AddressString, Me._oscAddressPattern)
		End Function

		Protected Overridable Function CheckOSCArguments(oscMsg As OpenSoundControl.Message) As Boolean
			' With this default, a handled message has no Arguments(0). Argument-derived numbers
			' then stay NaN unless a subclass overrides this.
			Return oscMsg.NumberOfArguments = 0
		End Function

		Protected MustOverride Function PackOSCActionData(oscMessage As OpenSoundControl.Message) As ActionData

		Public MustOverride Function Execute(param As Object) As Responses.IActionResponseMessage Implements IInputTriggerAction.Execute
	End Class
End Namespace
