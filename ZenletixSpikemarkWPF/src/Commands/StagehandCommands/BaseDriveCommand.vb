' Keeps a drive command's enabled state in step with the selected motor and its drive. Any
' PropertyChanged from the selection manager runs RegisterForNotificationHandlers. That method
' detaches from the previously observed motor and its Drive, then attaches to the newly selected
' stagehand if it is backed by a Motor. ObservedPropertyChanged raises CanExecuteChanged only for
' names listed in PropertyChangesToObserve. CanExecute checks MotorObserved before deferring to
' SecureCanExecute, and it treats an authorization failure as disabled.
Imports System.ComponentModel
Imports Zenletix.SpikemarkCore
Imports Zenletix.SpikemarkWPF.ViewModels

Namespace Commands.StagehandCommands
Public MustInherit Class BaseDriveCommand
    Inherits BaseMotorCommand

    Public Sub New(ByVal selectionManager As IStagehandSelectionManager)
        MyBase.New(selectionManager)

        ' Names are compared exactly against PropertyChangedEventArgs.PropertyName, and subclasses
        ' can add more through this protected list.
        Me.PropertyChangesToObserve = New List(Of String)

        Me.PropertyChangesToObserve.Add("HardwareInfo")
        Me.PropertyChangesToObserve.Add("StagehandConnectionStateChanged")
        Me.PropertyChangesToObserve.Add("HardwareInfo")
        Me.PropertyChangesToObserve.Add("DriveDetected")
    End Sub

    Public Overrides Function CanExecute(ByVal parameter As Object) As Boolean
        If Me.MotorObserved Is Nothing Then
            Return False
        Else
            Try
                Return SecureCanExecute(parameter)
            Catch ex As UnauthorizedAccessException
                Return False
            End Try
        End If
    End Function

    ''' <summary>
    ''' This override does not call the base version, so it reacts to every selection manager
    ''' property change, not only "SelectedStagehand", and BaseMotorCommand's SelectedMotor is not
    ''' updated here; this class tracks MotorObserved instead.
    ''' </summary>
    Protected Overrides Sub SingleStagehandSelectionChanged(ByVal sender As Object, ByVal e As PropertyChangedEventArgs)
        Me.RegisterForNotificationHandlers()
        Me.RaiseCanExecuteChanged(Me, Nothing)
    End Sub

    Protected Property PropertyChangesToObserve As IList(Of String)

    Private _motorToObserve As Motor
    Public Property MotorObserved As Motor
        Get
            Return Me._motorToObserve
        End Get
        Protected Set(ByVal value As Motor)
            If (value Is Me._motorToObserve) Then
                Return
            End If

            Me._motorToObserve = value

        End Set
    End Property

    Protected Sub RegisterForNotificationHandlers()

        'Unregister
        If Me.MotorObserved IsNot Nothing Then ' Remove the old handler

            ' Both handlers come off the old motor and its Drive before the reference is cleared,
            ' so events from a deselected motor no longer re-query this command.
            RemoveHandler Me.MotorObserved.PropertyChanged, AddressOf Me.ObservedPropertyChanged
            RemoveHandler Me.MotorObserved.Drive.PropertyChanged, AddressOf Me.ObservedPropertyChanged
            Me.MotorObserved = Nothing

        End If

        'Register
        If Me.SelectionManager.SelectedStagehand IsNot Nothing Then
            ' TryCast yields Nothing for a stagehand that is not a motor, which leaves CanExecute
            ' returning False and attaches no handlers.
            Me.MotorObserved = TryCast(Me.SelectionManager.SelectedStagehand.BackingStagehand, Motor)


            ' Only add the handler if the stagehand is a motor
            If Me.MotorObserved IsNot Nothing Then

                'Connects to the motors property changes and drive property changes
                'so CanExecute will be notified when an observed property changes
                AddHandler Me._motorToObserve.PropertyChanged, AddressOf Me.ObservedPropertyChanged
                ' Drive events arrive through the same handler as motor events, so a name such as
                ' "DriveDetected" raised by the Drive passes through the same filter.
                AddHandler Me.MotorObserved.Drive.PropertyChanged, AddressOf Me.ObservedPropertyChanged

            End If

        End If

    End Sub

    Protected Overridable Sub ObservedPropertyChanged(ByVal sender As Object, ByVal e As PropertyChangedEventArgs)
        ' For example, a Drive change named "DriveDetected" re-queries CanExecute, while a change
        ' whose name is not in the list is ignored.
        If (Me.PropertyChangesToObserve.Contains(e.PropertyName)) Then
            Me.RaiseCanExecuteChanged(Me, Nothing)
        End If

    End Sub


End Class
End Namespace
