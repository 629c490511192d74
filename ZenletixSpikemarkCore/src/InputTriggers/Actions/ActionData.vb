Namespace InputTriggers.Actions
	''' <summary>
	''' Stores information that can be used by IInputTriggerAction objects.
	''' </summary>
	Public Class ActionData

		Private _CueNumber As Double

		Private _PlaybackNumber As Double

		Private _StepNumber As Double

		Private _MotorName As String

		Private _SpikeName As String

		Private _Data As Double

		''' <summary>
		''' Constructor looks for values in parameters and attempts to convert it to numerics.
		''' </summary>
		''' <param name="cueNumber">
		''' Cue Number
		''' </param>
		''' <param name="motorName">
		''' Motor Name
		''' </param>
		''' <param name="playbackNumber">
		''' Playback Number
		''' </param>
		''' <param name="stepNumber">
		''' Step Number
		''' </param>
		''' <param name="data">
		''' Data associated with the message
		''' </param>
		''' <param name="spikeName">
		''' Name of spike
		''' </param>
		''' <remarks>
		''' Cue, playback and step numbers are passed as strings. They will be tested
		''' to see if numeric values exist within the strings and converted.
		''' </remarks>
		Public Sub New(cueNumber As String, motorName As String, playbackNumber As String, stepNumber As String, Optional data As Double = Double.NaN, Optional spikeName As String = "")

			' Underscores in motor and spike names become spaces, so a message naming "Stage_Left"
			' finds a motor named "Stage Left". Lookups compare against this cleaned name.
			Me.MotorName = Me.CleanName(motorName)
			Me.SpikeName = Me.CleanName(spikeName)

			' The default NaN marks that no value came with the message, so zero stays usable as a
			' real value.
			Me.Data = data

			' TryParse writes zero when it fails, so NaN is set here instead. An empty or
			' non-numeric cue string then reads as "no cue" and is never taken as cue zero.
			If Double.TryParse(cueNumber, Me.CueNumber) = False Then

				Me.CueNumber = Double.NaN
			End If

			' Same rule as the cue number: unparsable input becomes NaN, not zero.
			If Double.TryParse(playbackNumber, Me.PlaybackNumber) = False Then

				Me.PlaybackNumber = Double.NaN
			End If

			' Same rule again. Actions that pass "" for all three numbers get NaN in each.
			If Double.TryParse(stepNumber, Me.StepNumber) = False Then

				Me.StepNumber = Double.NaN
			End If
		End Sub

		''' <summary>
		''' Cue Number
		''' </summary>
		Public Property CueNumber As Double

			Get
				Return _CueNumber
			End Get
			Set(value As Double)
				_CueNumber = value
			End Set
		End Property

		''' <summary>
		''' Playback Number
		''' </summary>
		Public Property PlaybackNumber As Double

			Get
				Return _PlaybackNumber
			End Get
			Set(value As Double)
				_PlaybackNumber = value
			End Set
		End Property

		''' <summary>
		''' Step Number
		''' </summary>
		Public Property StepNumber As Double

			Get
				Return _StepNumber
			End Get
			Set(value As Double)
				_StepNumber = value
			End Set
		End Property

		''' <summary>
		''' Name of motor being addressed.
		''' </summary>
		Public Property MotorName As String

			Get
				Return _MotorName
			End Get
			Set(value As String)
				_MotorName = value
			End Set
		End Property

		''' <summary>
		''' Name of spike being addressed.
		''' </summary>
		Public Property SpikeName As String

			Get
				Return _SpikeName
			End Get
			Set(value As String)
				_SpikeName = value
			End Set
		End Property

		''' <summary>
		''' Data that may be associated with the message.
		''' </summary>
		Public Property Data As Double

			Get
				Return _Data
			End Get
			Set(value As Double)
				_Data = value
			End Set
		End Property

		''' <summary>
		''' Removes prohibited characters from names
		''' </summary>
		''' <param name="name">String to become name.</param>
		''' <returns>
		''' Clean string.
		''' </returns>
		Private Function CleanName(name As String) As String

			' replace underscores with spaces
			Return name.Replace("_", " ")
		End Function

	End Class

End Namespace
