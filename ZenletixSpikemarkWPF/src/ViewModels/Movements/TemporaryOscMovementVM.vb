' Presents an OSC message movement as an editable cue child. The constructor copies the message
' text and parsed message out of the movement's position, which must be an OSCMessageSpike or the
' cast throws. It also wraps the movement's messenger in its own stagehand view model. After that,
' the text and message live in this object's fields. Setting MessageString parses the text into a
' fresh Message and assigns it through OSCMessage, so bindings on both properties are notified.
Imports Zenletix.SpikemarkCore
Imports Zenletix.SpikemarkCore.OpenSoundControl

Namespace ViewModels.Movements
	Public Class TemporaryOscMovementVM
		Inherits MovementVM

#Region "Private Variables and Properties"

		Private ReadOnly _backingMove As OSCMessageMovement
		Private ReadOnly _backingStagehandVm As Stagehands.OscMessengerVM

		Private _messageString As String
		Private _oscMessage As Message

		Private Shadows _ActionLabel As String
		Private Shadows _DirectionLabel As String
		Private Shadows _DirectionColor As String

#End Region ' Private Variables and Properties

#Region "Public Variables and Properties"

		Public Overrides ReadOnly Property BackingStagehandVm As Stagehands.StagehandVM
			Get
				Return Me._backingStagehandVm
			End Get
		End Property


		Public ReadOnly Property ParentId As Double
			Get
				Return Me.BackingMovement.Parent.ID
			End Get
		End Property


		Public Overridable Property MessageString As String
			Get
				Return Me._messageString
			End Get

			Set(value As String)
				' Equal text is ignored, so rebinding the same string neither re-parses nor raises
				' change events.
				If value <> Me._messageString Then
					Me._messageString = value

					' Each change builds a new Message that starts with a "/" address before
					' ParseString reads the new text into it; OSCMessage then raises its own
					' change event.
					Dim _msg As New Message("/")
					_msg.ParseString(Me.MessageString)
					Me.OSCMessage = _msg

					Me.NotifyPropertyChanged()
				End If
			End Set
		End Property

		Public Overridable Property OSCMessage As Message
			Get
				Return Me._oscMessage
			End Get

			Set(value As Message)
				If Not value = Me._oscMessage Then
					Me._oscMessage = value
					Me.NotifyPropertyChanged()
				End If
			End Set
		End Property


		Public Overrides ReadOnly Property ActionLabel As String
			Get
				Return Me._ActionLabel
			End Get
		End Property

		Public Overrides ReadOnly Property DirectionLabel As String
			Get
				Return Me._DirectionLabel
			End Get
		End Property

		Public Overrides ReadOnly Property DirectionColor As String
			Get
				Return Me._DirectionColor
			End Get
		End Property

#End Region ' Public Variables and Properties

#Region "Constructor(s)"

		Public Sub New(oscMove As OSCMessageMovement, authProvider As IAuthorizationProvider)
            MyBase.New(oscMove, authProvider)

			Me._backingMove = oscMove
			Me._backingStagehandVm = New Stagehands.OscMessengerVM(oscMove.Messenger, Nothing) ' We will never call back to our parent, so leave it null
			' Fields are set directly here, so construction raises no change events and does not
			' re-parse the text.
			Me._messageString = CType(Me._backingMove.Position, OSCMessageSpike).MessageString
			Me._oscMessage = CType(Me._backingMove.Position, OSCMessageSpike).OSCMessage
		End Sub

#End Region ' Constructor(s)

	End Class

End Namespace
