' Presents a MotorUpdateAction in the cue list and supplies the values its editor starts from. The
' constructor collects the MotorVM entries from the stagehand list, and Motor resolves the
' action's target motor to one of them by ID. DoubleValue and SelectedPropertyName are read from
' the action on each access. When the action raises PropertyChanged, HandleActionPropertyChanged
' re-raises the matching label notifications.
Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports Zenletix.SpikemarkCore
Imports Zenletix.SpikemarkCore.SpikemarkActions
Imports Zenletix.SpikemarkWPF.Commands.CueCommands
Imports Zenletix.SpikemarkWPF.ViewModels.Stagehands

Namespace ViewModels.SpikemarkActions
    Public Class MotorUpdateActionVM : Inherits BaseSpikemarkActionVM(Of Motor)

        Public Sub New()
            ' Passes Nothing for the action, stagehand list and playback manager, so Motors stays
            ' empty.
            Me.New(Nothing, Nothing, Nothing)
        End Sub
        Public Sub New(spikemarkAction As MotorUpdateAction, stagehandSource As IList(Of StagehandVM), pbManager As IPlaybackManager)
            MyBase.New(spikemarkAction, stagehandSource, pbManager)
            ' Keeps only MotorVM entries and skips other stagehand types; this loop runs only at
            ' construction.
            If stagehandSource IsNot Nothing Then
                For Each sh In stagehandSource
                    Dim asMotor As MotorVM = TryCast(sh, MotorVM)
                    If asMotor IsNot Nothing Then Me.Motors.Add(asMotor)
                Next
            End If
        End Sub

        ''' <summary>
        '''  Gets or sets the command that can be invoked to paste the action into its current cue
        ''' </summary>
        Public Overrides Property PasteCmd As System.Windows.Input.ICommand = New PasteSameGoableCommand(Of MotorUpdateActionVM)(Me)

        Public ReadOnly Property BackingMotorUpdateAction As MotorUpdateAction
            Get
                ' Nothing when the backing action is not a MotorUpdateAction.
                Return TryCast(Me.BackingSpikemarkAction, MotorUpdateAction)
            End Get
        End Property

        Public Property Motors As New ObservableCollection(Of MotorVM)

        Public ReadOnly Property Motor As MotorVM
            Get
                If Me.BackingMotorUpdateAction IsNot Nothing AndAlso Me.BackingMotorUpdateAction.TargetMotor IsNot Nothing Then
                    ' Matching by ID returns the instance held in Motors, so repeated reads give
                    ' the same object; the result is Nothing when the target motor has no VM in
                    ' the list.
                    Return Me.Motors.FirstOrDefault(Function(m As MotorVM) m.ID = Me.BackingMotorUpdateAction.TargetMotor.ID)
                Else
                    Return Nothing
                End If
            End Get
        End Property

        Public ReadOnly Property DoubleValue As Double
            Get
                ' The stored setting value is converted with CDbl on every read.
                Return CDbl(Me.BackingMotorUpdateAction.SetPropertyValue)
            End Get
        End Property
        Public ReadOnly Property SelectedPropertyName As String
            Get
                Return Me.BackingMotorUpdateAction.SetActionableName
            End Get
        End Property
        Public Overrides ReadOnly Property TargetPropertyLabel As String
            Get
                Return Me.SelectedPropertyName
            End Get
        End Property
        Public Overrides ReadOnly Property TargetValueLabel As String
            Get
                Return Me.DoubleValue.ToString
            End Get
        End Property
        Public Overrides ReadOnly Property TargetObjectTypeLabel As String
            Get
                ' A single space stands in when no MotorVM matches; otherwise a motor named Winch
                ' 3 shows as Winch 3's.
                If Me.Motor Is Nothing Then Return " "
                Return String.Format("{0}'s", Me.Motor.Name)
            End Get
        End Property
        Public Overrides ReadOnly Property TargetObjectLabel As String
            Get
                ' Reads the name from the model's target motor, so it still shows when no MotorVM
                ' matches.
                If Me.BackingMotorUpdateAction Is Nothing OrElse Me.BackingMotorUpdateAction.TargetMotor Is Nothing Then Return " -- "
                Return Me.BackingMotorUpdateAction.TargetMotor.Name
            End Get
        End Property

        Public Overrides Function GetEditorVM() As BaseGoableEditorVM
            Return New MotorUpdateActionEditorVM(Me)
        End Function

        ''' <summary>
        ''' Fires when the propertyChanged event fires on the underlying Action, telling the VM to update displayed values based on changes made within the action.
        ''' </summary>
        Protected Overrides Sub HandleActionPropertyChanged(sender As Object, e As PropertyChangedEventArgs)
            ' Maps model property names onto the labels derived from them; other names are
            ' ignored.
            If e.PropertyName = "TargetMotor" Then
                NotifyPropertyChanged("TargetObjectLabel")
                NotifyPropertyChanged("TargetObjectTypeLabel")
            End If

            If e.PropertyName = "SetPropertyValue" Then
                NotifyPropertyChanged("TargetValueLabel")
            End If

            If e.PropertyName = "SetActionableName" Then
                NotifyPropertyChanged("TargetPropertyLabel")
            End If

        End Sub

        Public Overrides Function GetOrCreateNewSpikemarkAction() As BaseSpikemarkAction(Of Motor)
            ' A newly created action is returned without being attached to this VM.
            If Me.BackingSpikemarkAction Is Nothing Then
                Return New MotorUpdateAction
            Else
                Return Me.BackingSpikemarkAction
            End If
        End Function

        Public Overrides Function ToString() As String
            If Me.BackingSpikemarkAction Is Nothing Then
                Return "Motor Update Action VM"
            Else
                ' The cast requires the backing action to derive from BaseGoable.
                Return String.Format("{0} VM", DirectCast(Me.BackingSpikemarkAction, BaseGoable).Name)
            End If
        End Function
    End Class
End Namespace
