''' <summary>
''' Converts between ConsoleEvent and the console's text messages. A message is the decimal opcode,
''' the component id and any arguments, separated by commas and ended by ';', for example
''' "15,0,1;" (HEARTBEAT from component 0 with argument "1").
''' </summary>
Public Class ConsoleMessageConverter

    Private Const FIELD_SEPARATOR As Char = ","c
    Private Const MESSAGE_DELIMITER As Char = ";"c

    ''' <summary>
    ''' Builds the text message for an event, ending with the delimiter.
    ''' </summary>
    Public Shared Function ConvertEventToMessage(evt As ConsoleEvent) As String
        Dim fields As New List(Of String) From {CInt(evt.Opcode).ToString(), evt.ComponentId.ToString()}
        fields.AddRange(evt.Args)
        Return String.Join(FIELD_SEPARATOR.ToString(), fields) & MESSAGE_DELIMITER
    End Function

    ''' <summary>
    ''' Parses a message, with or without its delimiter. An opcode that is a number but no member of
    ''' ConsoleOpcodes still converts, so the caller can report it as unknown.
    ''' </summary>
    ''' <exception cref="ArgumentException">The message has no numeric opcode and component id.</exception>
    Public Shared Function ConvertMessageToEvent(message As String) As ConsoleEvent
        If message Is Nothing Then Throw New ArgumentNullException(NameOf(message))

        Dim fields As String() = message.Trim().TrimEnd(MESSAGE_DELIMITER).Split(FIELD_SEPARATOR)
        Dim opcode As Integer
        Dim componentId As Integer
        If fields.Length < 2 OrElse
                Not Integer.TryParse(fields(0), opcode) OrElse
                Not Integer.TryParse(fields(1), componentId) Then
            Throw New ArgumentException(String.Format("Not a console message: {0}", message), NameOf(message))
        End If

        Return New ConsoleEvent(CType(opcode, ConsoleOpcodes), componentId, fields.Skip(2).ToList())
    End Function

End Class
