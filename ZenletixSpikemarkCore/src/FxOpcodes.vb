''' <summary>
''' Holds the opcode strings for reading inputs and outputs and for switching outputs on or off.
''' </summary>
Public Class FxOpcodes
	Public Shared READ_ALL_INPUTS = "15"
	Public Shared READ_INPUT = "16"
	Public Shared ENABLE_OUTPUT = "17"
	Public Shared DISABLE_OUTPUT = "18"
	Public Shared READ_ALL_OUTPUTS = "19"
End Class
