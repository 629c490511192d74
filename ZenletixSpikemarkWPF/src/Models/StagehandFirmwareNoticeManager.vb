Imports System.Windows

Namespace Models
    ''' <summary>
    ''' Shows the firmware-upgrade notice at most once per instance.
    ''' </summary>
    Public Class StagehandFirmwareNoticeManager
        Public Sub New()
            Shown = False
        End Sub

        Public Property Shown As Boolean

        Public Sub ShowNotice()
            If Shown Then Return
            ' Set before dispatching so repeat calls made while the dialog is pending do not queue
            ' a second one.
            Shown = True

            ' BeginInvoke returns at once. The dialog opens later on the UI thread and does not
            ' block the caller.
            Application.Current.Dispatcher.BeginInvoke(Sub()
                                                           Dim noticeDialog As New MotorFirmwareUpgradeNoticeDialog
                                                           noticeDialog.Owner = My.Application.MainWindow
                                                           'NOTE: modal behavior causes a beep to otherwise sound in response keyboard activity when there are no dialogs blocking
                                                           noticeDialog.ShowDialog()
                                                       End Sub)
        End Sub
    End Class
End Namespace
