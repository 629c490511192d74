' Stands in for the Modbus TCP transport of the NModbus library: MBAP framing over a TcpClient.
Imports System.IO
Imports System.Net.Sockets

Namespace NModbus
    ''' <summary>
    ''' Sends one request frame at a time and reads its reply. A frame is the MBAP header
    ''' (transaction id, protocol id 0, length, unit id; big-endian) followed by the PDU.
    ''' </summary>
    Friend Class ModbusIpTransport
        Implements IModbusTransport

        Private Const MbapHeaderLength As Integer = 7

        Private ReadOnly _client As TcpClient
        Private _transactionId As UShort = 0

        Public Sub New(client As TcpClient)
            _client = client
        End Sub

        Public Property ReadTimeout As Integer Implements IModbusTransport.ReadTimeout
            Get
                Return _client.ReceiveTimeout
            End Get
            Set(value As Integer)
                _client.ReceiveTimeout = value
            End Set
        End Property

        Public Property WriteTimeout As Integer Implements IModbusTransport.WriteTimeout
            Get
                Return _client.SendTimeout
            End Get
            Set(value As Integer)
                _client.SendTimeout = value
            End Set
        End Property

        ''' <summary>
        ''' Sends the PDU to the unit and returns the reply's PDU. A Modbus exception reply throws
        ''' SlaveException; a closed connection, a timeout or a reply to another transaction throws
        ''' IOException.
        ''' </summary>
        Public Function SendRequest(unitId As Byte, pdu As Byte()) As Byte()
            _transactionId = CUShort((_transactionId + 1) And &HFFFF)
            Dim frame(MbapHeaderLength + pdu.Length - 1) As Byte
            WriteUInt16(frame, 0, _transactionId)
            WriteUInt16(frame, 2, 0)
            WriteUInt16(frame, 4, CUShort(pdu.Length + 1))
            frame(6) = unitId
            Array.Copy(pdu, 0, frame, MbapHeaderLength, pdu.Length)

            Dim stream As NetworkStream = _client.GetStream()
            stream.Write(frame, 0, frame.Length)

            Dim header As Byte() = ReadExactly(stream, MbapHeaderLength)
            Dim replyId As Integer = header(0) * 256 + header(1)
            Dim replyLength As Integer = header(4) * 256 + header(5)
            If replyId <> _transactionId Then
                Throw New IOException($"Reply transaction id {replyId} does not match request id {_transactionId}.")
            End If
            If replyLength < 2 Then
                Throw New IOException($"Reply length {replyLength} is too short.")
            End If
            Dim reply As Byte() = ReadExactly(stream, replyLength - 1)

            If reply(0) = (pdu(0) Or &H80) Then
                Throw New SlaveException(header(6), pdu(0), reply(1))
            End If
            Return reply
        End Function

        Private Shared Sub WriteUInt16(buffer As Byte(), offset As Integer, value As UShort)
            buffer(offset) = CByte(value >> 8)
            buffer(offset + 1) = CByte(value And &HFF)
        End Sub

        Private Shared Function ReadExactly(stream As NetworkStream, count As Integer) As Byte()
            Dim buffer(count - 1) As Byte
            Dim done As Integer = 0
            While done < count
                Dim read As Integer = stream.Read(buffer, done, count - done)
                If read = 0 Then
                    Throw New IOException("The connection closed before the whole reply arrived.")
                End If
                done += read
            End While
            Return buffer
        End Function

    End Class
End Namespace
