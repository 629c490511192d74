''' <summary>
''' Bundles a console opcode, the integer id of the component it targets, and its string arguments;
''' Args holds the caller's list itself.
''' </summary>
Public Structure ConsoleEvent

    Public ReadOnly Opcode As ConsoleOpcodes
    Public ReadOnly ComponentId As Integer
    Public ReadOnly Args As System.Collections.Generic.List(Of String)

    Public Sub New(opcode As ConsoleOpcodes, componentId As Integer, args As System.Collections.Generic.List(Of String))
        Me.Opcode = opcode
        Me.ComponentId = componentId
        Me.Args = args
    End Sub

End Structure
