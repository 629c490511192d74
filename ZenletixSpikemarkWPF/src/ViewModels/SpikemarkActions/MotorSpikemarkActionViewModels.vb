' View models for an action that runs a named method on one motor. MotorMethodActionVM wraps a
' MotorMethodAction, keeps the MotorVM entries from the stagehand list, and resolves the action's
' target motor to one of them by ID. Its labels read the action live and are re-notified when the
' action raises TargetMotor, SetPropertyValue or SetActionableName. MotorMethodActionEditorVM
' copies the resolved motor and method name into editable properties and writes them back only
' when both are set. It logs each change by comparing values read through the display view model
' before and after the write.
Imports Zenletix.SpikemarkCore
Imports Zenletix.SpikemarkCore.SpikemarkActions
Imports Zenletix.SpikemarkWPF.ViewModels.Stagehands
Imports Zenletix.SpikemarkWPF.Commands.CueCommands
Imports System.ComponentModel
Imports System.Windows
Imports Zenletix.SpikemarkWPF.Controls.CueList
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Collections.ObjectModel


Namespace ViewModels.SpikemarkActions

    ''' <summary>
    ''' An action which updates the actionable properties on a single motor.
    ''' </summary>
    Public Class MotorMethodActionVM
        Inherits BaseSpikemarkActionVM(Of Motor)

        ''' <summary>
        ''' With no action, BackingMotorMethodAction is Nothing and Motors is empty. Motor and
        ''' SelectedMethodName then return Nothing.
        ''' </summary>
        Public Sub New()
            Me.New(Nothing, Nothing, Nothing)
        End Sub

        Public Sub New(ByVal spikemarkAction As MotorMethodAction,
                       stagehandSource As IList(Of StagehandVM),
                       pbManager As IPlaybackManager)
            MyBase.New(spikemarkAction, stagehandSource, pbManager)

            ' Created before filling, so Motors starts as an empty collection even without a
            ' stagehand source.
            Me.Motors = New ObservableCollection(Of MotorVM)()

            If stagehandSource IsNot Nothing Then

                For Each sh As StagehandVM In stagehandSource

                    ' TryCast gives Nothing for stagehands that are not motors, so only motors are
                    ' kept, in source order.
                    Dim motorItem As Stagehands.MotorVM = TryCast(sh, Stagehands.MotorVM)

                    If motorItem IsNot Nothing Then
                        Me.Motors.Add(motorItem)
                    End If

                Next
            End If
        End Sub

#Region "Create a custom paste for motor method action vm's."

        ''' <summary>
        ''' Created during construction, with this instance as its argument.
        ''' </summary>
        Public Overrides Property PasteCmd As ICommand = New PasteSameGoableCommand(Of MotorMethodActionVM)(Me)

#End Region

        Public ReadOnly Property BackingMotorMethodAction() As MotorMethodAction
            Get
                ' Nothing when the backing action is some other BaseSpikemarkAction(Of Motor)
                ' type.
                Return TryCast(Me.BackingSpikemarkAction, MotorMethodAction)
            End Get
        End Property

        Public Property Motors() As ObservableCollection(Of MotorVM)

        ''' <summary>
        ''' The current Stagehand that this object is targeting
        ''' </summary>
        Public ReadOnly Property Motor() As Stagehands.MotorVM
            Get

                Dim targetVm As Stagehands.MotorVM

                If Me.BackingMotorMethodAction IsNot Nothing AndAlso Me.BackingMotorMethodAction.TargetMotor IsNot Nothing Then
                    ' Matching is by ID, not by reference. A target motor with ID 7 resolves to
                    ' the first MotorVM in Motors whose ID is 7, or to Nothing if the stagehand
                    ' source held none.
                    targetVm = Me.Motors.FirstOrDefault(Function(m) m.ID = Me.BackingMotorMethodAction.TargetMotor.ID)
                Else
                    targetVm = Nothing
                End If

                Return targetVm
            End Get
        End Property

        Public ReadOnly Property SelectedMethodName As String
            Get
                ' Reads the action's SetActionableName on each call.
                Return If(Me.BackingMotorMethodAction Is Nothing, Nothing, Me.BackingMotorMethodAction.SetActionableName)
            End Get
        End Property

        Private ReadOnly _ActionDescription As String = "Execute "
        Public Overrides ReadOnly Property ActionDescription() As String
            Get
                Return Me._ActionDescription
            End Get
        End Property


        Public Overrides ReadOnly Property TargetPropertyLabel() As String
            Get
                ' Reads the action live, unlike the base label fixed at construction, so it
                ' follows method changes notified in HandleActionPropertyChanged.
                Return SelectedMethodName
            End Get
        End Property

        Public Overrides ReadOnly Property TargetObjectTypeLabel() As String
            Get
                ' Depends on the ID lookup in Motor. A target motor missing from Motors shows a
                ' single space here, while TargetObjectLabel still gives its name.
                If Me.Motor Is Nothing Then
                    Return " "
                Else
                    Return String.Format("{0}", Me.Motor.Name)
                End If
            End Get
        End Property

        Public Overrides ReadOnly Property TargetObjectLabel() As String
            Get
                If Me.BackingMotorMethodAction Is Nothing OrElse Me.BackingMotorMethodAction.TargetMotor Is Nothing Then
                    Return " -- "
                Else
                    ' Read from the model motor, not from Motors.
                    Return Me.BackingMotorMethodAction.TargetMotor.Name
                End If
            End Get
        End Property

        Public Overrides Function GetEditorVM() As BaseGoableEditorVM
            Return New MotorMethodActionEditorVM(Me)
        End Function

        Protected Overrides Sub HandleActionPropertyChanged(sender As Object, e As PropertyChangedEventArgs)

            ' TargetMotor feeds both object labels, so both are re-notified.
            If e.PropertyName = "TargetMotor" Then
                NotifyPropertyChanged("TargetObjectLabel")
                NotifyPropertyChanged("TargetObjectTypeLabel")
            End If

            If e.PropertyName = "SetPropertyValue" Then
                NotifyPropertyChanged("TargetValueLabel")
            End If

            ' SetActionableName drives TargetPropertyLabel through SelectedMethodName.
            If e.PropertyName = "SetActionableName" Then
                NotifyPropertyChanged("TargetPropertyLabel")
            End If
        End Sub

        Public Overrides Function GetOrCreateNewSpikemarkAction() As BaseSpikemarkAction(Of Motor)
            If Me.BackingSpikemarkAction IsNot Nothing Then
                Return Me.BackingSpikemarkAction
            Else
                ' The new action is returned but not assigned to BackingSpikemarkAction, so this
                ' view model still has no action.
                Return New MotorMethodAction()
            End If
        End Function

        Public Overrides Function ToString() As String
            If Me.BackingSpikemarkAction Is Nothing Then
                Return "Motor Method Action VM"
            Else
                ' For an action named Home this gives "Home VM".
                Return String.Format("{0} VM", Me.BackingSpikemarkAction.Name)
            End If
        End Function
    End Class

    Public Class MotorMethodActionEditorVM
        Inherits BaseGoableEditorVM


        Public Sub New(ByVal actionVM As BaseGoableVM)
            MyBase.New(actionVM)
            ' Throws InvalidCastException for any other view model type, even though the parameter
            ' is typed as BaseGoableVM.
            Me._BackingActionVM = CType(actionVM, MotorMethodActionVM)
            ' Working copies taken from the display view model. The action is not touched until
            ' SaveChanges.
            Me.Motor = Me.BackingActionVM.Motor
            Me.SelectedMethodName = Me.BackingActionVM.SelectedMethodName
        End Sub

        Private _WindowTitle As String = "Update Motor Property Action Editor"

        Public Overrides ReadOnly Property WindowTitle() As String
            Get
                Return Me._WindowTitle
            End Get
        End Property

        Private _BackingActionVM As MotorMethodActionVM

        Public ReadOnly Property BackingActionVM() As MotorMethodActionVM
            Get
                Return Me._BackingActionVM
            End Get
        End Property

        Public Overrides Property DeleteCmd As ICommand = New DeleteActionCommand()

        Private _motor As Stagehands.MotorVM
        Public Property Motor() As Stagehands.MotorVM
            Get
                Return Me._motor
            End Get
            Set(ByVal value As Stagehands.MotorVM)
                ' Reference comparison, so choosing the same MotorVM instance raises no change.
                If Me._motor IsNot value Then
                    Me._motor = value
                    Me.NotifyPropertyChanged("Motor")
                End If
            End Set
        End Property

        Private _selectedMethodName As String
        Public Property SelectedMethodName() As String
            Get
                Return Me._selectedMethodName
            End Get
            Set(ByVal value As String)
                ' VB string comparison treats Nothing and an empty string as equal, so switching
                ' between them raises no notification.
                If Me._selectedMethodName <> value Then
                    Me._selectedMethodName = value
                    Me.NotifyPropertyChanged("SelectedMethodName")
                End If
            End Set
        End Property

        Public Property ActionTypeLabel As String = "Motor Method Action"

        Public Overrides Sub SaveChanges()
            ' A motor and a method are both required. Otherwise nothing is saved, and the edits
            ' remain only in this editor.
            If Me.SelectedMethodName IsNot Nothing AndAlso Me.Motor IsNot Nothing Then
                ' Old values are captured first because the writes below change what
                ' BackingActionVM reports.
                Dim loggedMethod As String = Me.BackingActionVM.SelectedMethodName
                Dim loggedMotor As Stagehands.MotorVM = Me.BackingActionVM.Motor

                ' The editor holds MotorVMs, but the action stores the underlying model motor.
                Me.BackingActionVM.BackingMotorMethodAction.TargetMotor = Me.Motor.BackingMotor

                ' The method name is set with Nothing as the second argument.
                Me.BackingActionVM.BackingMotorMethodAction.SetProperty(Me.SelectedMethodName, Nothing)

                ' Read back through the display view model, so the log shows what the action now
                ' holds. Nothing and an empty name compare equal here too.
                If loggedMethod <> Me.BackingActionVM.SelectedMethodName Then ZENLETIX.Logging.ActivityLog.LogTrace(
                    Me.BackingActionVM,
                    String.Format("Changed method from {0} to {1}",
                                  loggedMethod,
                                  Me.BackingActionVM.SelectedMethodName)
                )

                ' The new motor is resolved again by ID from Motors and compared by reference with
                ' the earlier instance.
                If loggedMotor IsNot Me.BackingActionVM.Motor Then
                    ' "None" is used when the action had no resolvable motor before.
                    Dim loggedMotorName As String = If(loggedMotor Is Nothing, "None", loggedMotor.Name)
                    ZENLETIX.Logging.ActivityLog.LogTrace(
                        Me.BackingActionVM,
                        String.Format("Changed motor from {0} to {1}",
                                      loggedMotorName,
                                      Me.BackingActionVM.Motor.Name)
                    )
                End If
            End If
        End Sub

        Public Overrides Sub CancelChanges()
            ' Resets both working copies from the action through the setters, so bound controls
            ' refresh.
            Me.Motor = Me.BackingActionVM.Motor
            Me.SelectedMethodName = Me.BackingActionVM.SelectedMethodName
        End Sub

        Public Overrides Sub Delete()

        End Sub

        Public Overrides Function GetEditorControl() As ContentControl
            ' The same view model is both the control's DataContext and the content of its
            ' parameters area.
            Dim editorControl As New SpikemarkActionEditorControl() With {
                .DataContext = Me
            }
            editorControl.EditableParametersControl.Content = Me
            Return editorControl
        End Function

        Protected Overrides Sub HandleGoableStateChanged()
            ' Throws InvalidCastException if DeleteCmd has been replaced with another command
            ' type. Otherwise it passes the state change on to the delete command.
            CType(Me.DeleteCmd, DeleteActionCommand).MovementStateChanged()
        End Sub
    End Class
End Namespace
