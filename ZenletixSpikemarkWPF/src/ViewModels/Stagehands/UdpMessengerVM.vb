Imports System.Windows
Imports System.Windows.Media
Imports Zenletix.SpikemarkCore

Namespace ViewModels.Stagehands

    ''' <summary>
    ''' view model for a UDP messenger stagehand
    ''' </summary>
    Public Class UdpMessengerVM
        Inherits StagehandVM

        Private ReadOnly _backingMessenger As Messenger

        Public Sub New(messenger As Messenger, myTagsDelegate As MyTagsDelegate)
            MyBase.New(messenger, myTagsDelegate)
            _backingMessenger = messenger

            AddHandler _backingMessenger.PropertyChanged, AddressOf HandleBackingMessengerPropertyChanged
        End Sub

        Public ReadOnly Property BackingMessenger As Messenger
            Get
                Return _backingMessenger
            End Get
        End Property

        Public Overrides ReadOnly Property StagehandStateDescription As String
            Get
                Return BackingMessenger.MessengerState.StateName
            End Get
        End Property

        Public Overrides ReadOnly Property StagehandStateBrush As Brush
            Get
                Return Zenletix.SpikemarkWPF.Resources.StagehandBrushes.UdpStateIcons(BackingMessenger.MessengerState.GetType())
            End Get
        End Property

        ''' <summary>
        ''' Messengers show the effects icon, as their running brush is the effects one.
        ''' </summary>
        Public Overrides ReadOnly Property StagehandStateIconStyle As Style
            Get
                Return TryCast(Application.Current.FindResource("FxStagehandStatusIconStyle"), Style)
            End Get
        End Property

        ''' <summary>
        ''' A state matching none of the listed types gets the disarmed brush.
        ''' </summary>
        Public Overrides ReadOnly Property StateBorderColor As SolidColorBrush
            Get
                Dim state As Object = BackingMessenger.MessengerState
                If TypeOf state Is MessengerStates.Complete Then Return MotionColors.FinishedBackgroundBrush
                If TypeOf state Is MessengerStates.Running Then Return MotionColors.ActiveBackgroundBrush
                If TypeOf state Is MessengerStates.MovementLoaded Then Return MotionColors.ArmedBackgroundBrush
                If TypeOf state Is MessengerStates.Inactive Then Return MotionColors.SleepBackgroundBrush
                Return MotionColors.DisarmedBackgroundBrush
            End Get
        End Property

        ''' <summary>
        ''' The step gets a messenger movement for this messenger; this view model is returned.
        ''' </summary>
        Public Overrides Function AddToSequenceStep(ByVal sequenceStepVM As SequenceStepVM) As IAddableToSequenceStep
            sequenceStepVM.BackingSequenceStep.AddNewMessengerMovement(BackingMessenger)
            Return Me
        End Function

        ''' <summary>
        ''' The state drives the description, the brush, the icon and the border colour.
        ''' </summary>
        Private Sub HandleBackingMessengerPropertyChanged(sender As Object, e As System.ComponentModel.PropertyChangedEventArgs)
            If e.PropertyName = "MessengerState" Then
                NotifyPropertyChanged("StagehandStateIconStyle")
                NotifyPropertyChanged("StagehandStateDescription")
                NotifyPropertyChanged("StagehandStateBrush")
                NotifyPropertyChanged("StateBorderColor")
            End If
        End Sub

    End Class
End Namespace
