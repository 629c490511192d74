' Opens a non-modal dialog for resolving absolute-encoder errors on the single selected motor. It
' tracks that motor by keeping handlers on the motor and on its Position. Changes to either, or to
' the selection, cause CanExecute to be re-evaluated. The command is enabled when the motor has an
' encoder error or uses an absolute encoder.
Imports System.ComponentModel
Imports Zenletix.SpikemarkCore.Auth.Aspects

Namespace Commands.StagehandCommands
    Public Class AbsoluteEncoderInfoDialogCommand
        Inherits BaseMotorCommand

        Private _Name As String = "Launch Absolute Encoder Config"

        Public Sub New(selectionManager As ViewModels.IStagehandSelectionManager)
            MyBase.New(selectionManager)

        End Sub

        ''' <summary>
        ''' The handlers must be detached from the previous motor before SelectedMotor is replaced.
        ''' Otherwise the old motor would keep raising CanExecuteChanged, and reselecting it would
        ''' attach duplicate handlers.
        ''' </summary>
        Protected Overrides Sub SingleStagehandSelectionChanged(sender As Object, e As PropertyChangedEventArgs)
            'If the selected motor is not nothing then unsubscribe to this motors changes
            If SelectedMotor IsNot Nothing Then
                RemoveHandler SelectedMotor.PropertyChanged, AddressOf MotorPropertyChanged
                RemoveHandler SelectedMotor.Position.PropertyChanged, AddressOf MotorPropertyChanged
            End If

            If SelectionManager.SelectedStagehand Is Nothing Then
                SelectedMotor = Nothing
            Else
                ' TryCast yields Nothing when the backing stagehand is not a Motor, so selecting a
                ' non-motor stagehand leaves no subscriptions and disables the command.
                SelectedMotor = TryCast(SelectionManager.SelectedStagehand.BackingStagehand, SpikeMarkCore.Motor)
            End If

            'Now that the selected motor has changed.. if the motor is not nothing subscribe to the motors changes
            If SelectedMotor IsNot Nothing Then
                AddHandler SelectedMotor.PropertyChanged, AddressOf MotorPropertyChanged
                AddHandler SelectedMotor.Position.PropertyChanged, AddressOf MotorPropertyChanged
            End If

            'Notify that the value returned from canExecute might have changed
            RaiseCanExecuteChanged(Nothing, Nothing)
        End Sub

        Private Sub MotorPropertyChanged(sender As Object, e As PropertyChangedEventArgs)
            ' Only these three property names cause re-evaluation; changes to any other motor or
            ' position property are ignored.
            If (e.PropertyName = "IsSimulating") Or (e.PropertyName = "IsAbsoluteEncoder") Or (e.PropertyName = "IsEncoderError") Then
                RaiseCanExecuteChanged(Nothing, Nothing)
            End If
        End Sub

        Protected Overrides ReadOnly Property Name As String
            Get
                Return _Name
            End Get
        End Property

        Protected Overrides Function SecureCanExecute(parameter As Object) As Boolean
            If SelectedMotor Is Nothing Then
                Return False
            End If

            ' An encoder error enables the command even when the position is not an absolute
            ' encoder.
            If SelectedMotor.Position.IsEncoderError Then
                Return True
            Else
                Return SelectedMotor.Position.IsAbsoluteEncoder
            End If
        End Function

        <AuthorizationAspect(PermissionName:="Launch Absolute Encoder Config")>
        Protected Overrides Sub SecureExecute(parameter As Object)
            ZENLETIX.Logging.ActivityLog.LogInfo("Fix Absolute Encoder Error Command", "Execute")

            ' CType throws InvalidCastException if the selected stagehand view model is not a
            ' MotorVM.
            Dim mvm As ViewModels.Stagehands.MotorVM = CType(SelectionManager.SelectedStagehand, ViewModels.Stagehands.MotorVM)

            Dim dialog As New EncoderErrorResolver(mvm.PositionVM) With {
                .Owner = System.Windows.Application.Current.MainWindow
            }

            ' Show returns immediately, so execution does not wait for the dialog to close.
            dialog.Show()

        End Sub

    End Class

End Namespace
