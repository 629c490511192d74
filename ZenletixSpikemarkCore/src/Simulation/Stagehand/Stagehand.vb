Namespace Simulation.Stagehand
Public MustInherit Class Stagehand

    Public Event RequestProcessed(ByVal sender As Object, ByVal response As String)

    Public MustOverride Sub ProcessRequest(ByVal request As String)

    Protected Sub NotifyRequestProcessed(ByVal response As String)
        RaiseEvent RequestProcessed(Me, response)
    End Sub

    ''' <summary>
    ''' Handlers get the whole request split on commas, so commands(0) is the opcode itself, and
    ''' they return the response text.
    ''' </summary>
    Public Delegate Function RequestProcessor(ByVal commands As String()) As String

    ''' <summary>
    ''' Error code in field 1 of a command reply; NONE (0) means the command was taken.
    ''' </summary>
    Public Enum ErrorCode
        NONE = 0
        ''' <summary>
        ''' An argument (position, speed, acceleration) is out of range.
        ''' </summary>
        AP_OO_RANGE = 1
        ''' <summary>
        ''' The command is not allowed in the axis's present state.
        ''' </summary>
        WRONG_STATE = 2
    End Enum

    ''' <summary>
    ''' LIMIT_STATUS value: bit 0 forward limit, bit 1 reverse limit.
    ''' </summary>
    Public Enum LimitStatus
        NO_LIMITS = 0
        FWD_LIMIT = 1
        REV_LIMIT = 2
        FWD_AND_REV_LIMITS = 3
    End Enum

    Public Enum BooleanStatus
        NO = 0
        YES = 1
    End Enum

    ''' <summary>
    ''' The effects opcodes, as the simulated effects controller answers them.
    ''' </summary>
    Public Class FxOpcodes
        Inherits Global.Zenletix.SpikemarkCore.FxOpcodes
    End Class
End Class
End Namespace
