Imports Zenletix.SpikemarkCore.OpenSoundControl

Namespace InputTriggers.Actions
	''' <summary>
	''' Base for actions addressed to one motor by name. CanExecute passes only for an ActionData
	''' whose MotorName finds a motor, so a subclass's Execute can cast param and call GetMotor
	''' without further checks.
	''' </summary>
	Public MustInherit Class BaseMotorAction

		Inherits BaseOSCAction

		''' <summary>
		''' Stores reference to the stagehand provider.
		''' </summary>
		Protected ReadOnly _stagehandProvider As IStagehandManager

		''' <summary>
		''' Constant instance to get context.
		''' </summary>
		''' <param name="stagehandProvider">
		''' IStagehandManager instance.
		''' </param>
		Public Sub New(stagehandProvider As IStagehandManager)

			' Kept for the action's lifetime and used for every motor lookup.
			_stagehandProvider = stagehandProvider
		End Sub


		''' <summary>
		''' Checks to see if the action can be performed on the object associated with the parameter.
		''' </summary>
		''' <param name="param">
		''' Object with information on how to find object to check.
		''' </param>
		''' <returns>
		''' True if referenced motor is ready.
		''' </returns>
		Public Overrides Function CanExecute(param As Object) As Boolean

			' check base conditions first
			If MyBase.CanExecute(param) = False Then Return False

			' cast to action data
			Dim data As ActionData = TryCast(param, ActionData)

			' check for an ActionData object containing a motor name
			If data Is Nothing Then Return False

			' Looked up by the cleaned name, with underscores already turned into spaces.
			Return _stagehandProvider.Stagehands.DeeplyFindMotorByName(data.MotorName) IsNot Nothing
		End Function

		''' <summary>
		''' Returns the Motor object associated with the action, null if it doesn't exist.
		''' </summary>
		''' <param name="actionData">ActionData object that desribes what motor we want.</param>
		''' <returns>
		''' Motor object otherwise nothing.
		''' </returns>
		Protected Function GetMotor(actionData As ActionData) As Motor
			' Returns Nothing when no motor has the name. Execute methods call this only after
			' CanExecute has found the motor.
			Return _stagehandProvider.Stagehands.DeeplyFindMotorByName(actionData.MotorName)
		End Function

		''' <summary>
		''' Creates an ActionData object from an address pattern and parameter list.
		''' </summary>
		''' <param name="msg">Message containing address pattern and data.</param>
		''' <returns>
		''' ActionData object containing address pattern and parameter list.
		''' </returns>
		Protected Overrides Function PackOSCActionData(msg As Message) As ActionData

			' NaN stays when no numeric value came with the message, so read actions need no
			' argument.
			Dim data As Double = Double.NaN

			' first argument should be the data value
			If msg.IsNumericArgument(0) = True Then

				' Only the motor name in container 2 is used from the address. A string form that
				' fails to parse leaves zero here, not NaN.
				Double.TryParse(msg.Arguments(0).Data.ToString, data)
			End If

			' pack an ActionData object with motor and data information
			Return New ActionData("", msg.GetContainer(2), "", "", data)
		End Function

	End Class
End Namespace
