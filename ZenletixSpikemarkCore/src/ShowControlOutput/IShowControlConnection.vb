' Queues text or byte messages for sending over a socket to a remote address and port, with
' explicit start and stop of sending, status flags and a logger.
Imports System.Net
Imports System.Net.Sockets
Imports ZENLETIX.Logging

Namespace ShowControlOutput
	Public Interface IShowControlConnection

#Region "Properties"

		Property RemoteAddress() As IPAddress
		Property Port() As Integer

		ReadOnly Property CanSend() As Boolean
		ReadOnly Property IsSending() As Boolean

		ReadOnly Property Socket As Socket

		Property Logger As ILogger

#End Region


		Sub AddOutputMessageToQueue(ByVal message As String)
		Sub AddBytesToQueue(ByVal message() As Byte)

		Sub StartSendingMessages()
		Sub StopSendingMessages()

	End Interface
End Namespace
