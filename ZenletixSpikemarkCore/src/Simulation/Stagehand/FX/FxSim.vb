' Simulates an effects unit with four switchable outputs. Each request is split on commas, and its
' first field selects a handler from a dictionary filled at construction. The handler's response
' is then raised through the base class event. Output state exists only in memory and is reported
' as a bitmask.
Imports Zenletix.SpikemarkCore.FxOpcodes

Namespace Simulation.Stagehand.FX
Public Class FxSim
    Inherits StagehandSim

    Private ReadOnly _processors As New Dictionary(Of String, RequestProcessor)

    ''' <summary>
    ''' Bit weights for the output mask. For example, outputs 1 and 3 enabled give 1 + 4 = 5.
    ''' </summary>
    Private Const OUTPUT1 As Integer = 1
    Private Const OUTPUT2 As Integer = 2
    Private Const OUTPUT3 As Integer = 4
    Private Const OUTPUT4 As Integer = 8

    Public Sub New()
        InitProcessors()
    End Sub

    ''' <summary>
    ''' An opcode with no registered processor makes the dictionary lookup throw
    ''' KeyNotFoundException.
    ''' </summary>
    Public Overrides Sub ProcessRequest(request As String)
        Dim commands = request.Split(","c)
        Dim response = _processors(commands(0))(commands)

        NotifyRequestProcessed(response)
    End Sub

    ''' <summary>
    ''' Nothing here depends on time, so ticks are ignored.
    ''' </summary>
    Public Overrides Sub Update(newTick As Integer)
    End Sub

    Private Property Output1Enabled As Boolean
    Private Property Output2Enabled As Boolean
    Private Property Output3Enabled As Boolean
    Private Property Output4Enabled As Boolean

    Private Function ProcessReadAllInputs(args As String()) As String
        'Returns 0 if inputs are disabled
        Return GenerateResponse(Stagehand.FxOpcodes.READ_ALL_INPUTS, 0)
    End Function

    Private Function ProcessReadInput(commands As String()) As String
        'Returns default value of 0
        Return GenerateResponse(Stagehand.FxOpcodes.READ_INPUT, 0)
    End Function

    Private Function ProcessEnableOutput(commands As String()) As String
        ' The second field is the output number, from 1 to 4. Other numbers change nothing but
        ' still get a 0 response. A non-numeric field makes Integer.Parse throw.
        Select Case Integer.Parse(commands(1))
            Case 1
                Output1Enabled = True
            Case 2
                Output2Enabled = True
            Case 3
                Output3Enabled = True
            Case 4
                Output4Enabled = True
        End Select

        Return GenerateResponse(Stagehand.FxOpcodes.ENABLE_OUTPUT, 0)
    End Function

    Private Function ProcessDisableOutput(commands As String()) As String
        Select Case Integer.Parse(commands(1))
            Case 1
                Output1Enabled = False
            Case 2
                Output2Enabled = False
            Case 3
                Output3Enabled = False
            Case 4
                Output4Enabled = False
        End Select

        Return GenerateResponse(Stagehand.FxOpcodes.DISABLE_OUTPUT, 0)
    End Function

    Private Function ProcessReadAllOutputs(commands As String()) As String
        Dim returnValue = 0

        If Output1Enabled Then
            returnValue += OUTPUT1
        End If
        If Output2Enabled Then
            returnValue += OUTPUT2
        End If
        If Output3Enabled Then
            returnValue += OUTPUT3
        End If
        If Output4Enabled Then
            returnValue += OUTPUT4
        End If

        Return GenerateResponse(Stagehand.FxOpcodes.READ_ALL_OUTPUTS, returnValue)
    End Function

    Private Sub InitProcessors()
        _processors(READ_ALL_INPUTS) = AddressOf ProcessReadAllInputs
        _processors(READ_INPUT) = AddressOf ProcessReadInput

        _processors(ENABLE_OUTPUT) = AddressOf ProcessEnableOutput
        _processors(DISABLE_OUTPUT) = AddressOf ProcessDisableOutput

        _processors(READ_ALL_OUTPUTS) = AddressOf ProcessReadAllOutputs
    End Sub
End Class

End Namespace
