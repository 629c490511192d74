''' <summary>
''' Declares the dialog's window class, which adds no members or logic of its own.
''' </summary>
Public Class MotorFirmwareUpgradeNoticeDialog

End Class
