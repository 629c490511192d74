' Presents a messenger movement as an editable cue child holding a plain text message. The
' constructor takes the message from the movement's position, which must be a MessengerSpike or
' the cast throws. It wraps the movement's messenger in a UDP messenger view model whose parent is
' left as Nothing. Later edits change only this object's field.
Imports Zenletix.SpikemarkCore

Namespace ViewModels.Movements
	Public Class TemporaryUdpMovementVM
		Inherits MovementVM

#Region "Private Variables and Properties"

		Private ReadOnly _backingMove As MessengerMovement
		Private ReadOnly _backingStagehandVm As Stagehands.UdpMessengerVM

		Private _message As String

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


		Public Property Message As String
			Get
				Return Me._message
			End Get

			Set(value As String)
				' Unlike the OSC message setter, there is no equality check, so every assignment
				' raises a change event even for the same text.
				Me._message = value
				Me.NotifyPropertyChanged()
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

		Public Sub New(udpMove As MessengerMovement, authProvider As IAuthorizationProvider)
            MyBase.New(udpMove, authProvider)

			Me._backingMove = udpMove
			Me._backingStagehandVm = New Stagehands.UdpMessengerVM(udpMove.Messenger, Nothing) ' We will never call back to our parent, so leave it null
			Me._message = CType(Me._backingMove.Position, MessengerSpike).Message
		End Sub

#End Region ' Constructor(s)

	End Class

End Namespace
