' Defines opcode strings as shared read-only fields, numbered "0" to "12". Callers compare them
' with the opcode field of a message or use them to build one.
Namespace ShowstopperNet
''' <summary>
''' This class contains all Show Control Showstopper opcodes.
''' </summary>
Public Class ShowstopperNetOpcodes
    ''' <summary>
    ''' The values are decimal text rather than integers, so they can be concatenated straight into
    ''' comma-separated messages.
    ''' </summary>
    Public Shared ReadOnly SHOWSTOPPER_INFO As String = "0"
    Public Shared ReadOnly START_JOGGING As String = "1"
    Public Shared ReadOnly STOP_JOGGING As String = "2"
    Public Shared ReadOnly SET_JOG_SPEED As String = "3"
    Public Shared ReadOnly SET_JOG_POSITION As String = "4"
    Public Shared ReadOnly GET_CUE_INFORMATION As String = "5"
    Public Shared ReadOnly GO_CUE As String = "6"
    Public Shared ReadOnly LOAD_NEXT_CUE As String = "7"
    Public Shared ReadOnly LOAD_PREV_CUE As String = "8"
    Public Shared ReadOnly JUMP_TO_CUE As String = "9"
    Public Shared ReadOnly DEADMAN_DOWN As String = "10"
    Public Shared ReadOnly DEADMAN_UP As String = "11"
    Public Shared ReadOnly GET_SELECTED_MOTOR_INFORMATION As String = "12"
End Class
End Namespace
