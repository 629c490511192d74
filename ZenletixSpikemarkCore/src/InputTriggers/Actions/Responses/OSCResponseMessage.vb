Imports Newtonsoft.Json

Namespace InputTriggers.Actions.Responses
	''' <summary>
	''' Creates the message returned from an OSC command.
	''' </summary>
	Public Class OSCResponseMessage

		Implements IActionResponseMessage

		Private _Address As String

		Private _Success As Boolean

		Private _Message As String

		Private _Data As Double


		''' <summary>
		''' A default constructor.
		''' </summary>
		''' <param name="success">
		''' True if the action executed successfully.
		''' </param>
		''' <param name="msg">
		''' Message to return.
		''' </param>
		Public Sub New(success As Boolean, Optional msg As String = "")

			' NaN means no value was returned. Replies built without setting Data keep it.
			Me.Data = Double.NaN

			' The deprecated actions pass "" here and set Message afterwards in an object
			' initializer.
			Me.Message = msg
			Me.Success = success
		End Sub


		''' <summary>
		''' Address to which the value is reported.
		''' </summary>
		Public Property Address As String

			Get
				Return _Address
			End Get
			Set(value As String)

				' Stays Nothing unless a caller sets it, and is serialized as null.
				_Address = value
			End Set
		End Property

		''' <summary>
		''' True if the execution of the command was successful.
		''' </summary>
		Public Property Success As Boolean Implements IActionResponseMessage.Success

			Get
				Return _Success
			End Get
			Set(value As Boolean)

				_Success = value
			End Set
		End Property

		''' <summary>
		''' Optional message to return. Primarily used if the command fails to describe
		''' why.
		''' </summary>
		Public Property Message As String

			Get
				Return _Message
			End Get
			Set(value As String)
				_Message = value
			End Set
		End Property

		''' <summary>
		''' Optional data packet to be returned. Must be numeric.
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
		''' Provides encoding to serialize this object.
		''' </summary>
		''' <returns>
		''' Serialized object.
		''' </returns>
		Public Function EncodeMessage() As String Implements IActionResponseMessage.EncodeMessage

			' Json.NET writes every public property, including Address and a NaN Data, into the
			' reply.
			Return JsonConvert.SerializeObject(Me).ToString()
		End Function

	End Class
End Namespace
