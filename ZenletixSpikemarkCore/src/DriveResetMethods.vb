''' <summary>
''' Maps each drive-reset option to a routine that takes a Motor. The disabled option does nothing.
''' The other sends an auxiliary-output-2 strobe request at once through the motor's connection.
''' </summary>
Public Class DriveResetMethods
	Public Shared DriveResetDictionary As Dictionary(Of DriveResetMethodEnum, Motor.ResetDrive) = New Dictionary(Of DriveResetMethodEnum, Motor.ResetDrive) From {
		  {DriveResetMethodEnum.ResetDisabled, AddressOf NoOp},
		  {DriveResetMethodEnum.StrobeAux2, AddressOf StrobeAux2}
	}
	Public Enum DriveResetMethodEnum
		ResetDisabled
		StrobeAux2
	End Enum

	Public Shared Sub NoOp(m As Motor)

	End Sub

	Public Shared Sub StrobeAux2(m As Motor)

		m.Connection.IssueRequestNow(MotorOpcodes.AUX_OUTPUT_2_STROBE + ",1,100")
	End Sub

End Class
