Imports System.Windows
Imports System.Windows.Media
Imports Zenletix.SpikemarkCore

Namespace ViewModels.Stagehands

    ''' <summary>
    ''' view model for an OSC messenger stagehand
    ''' </summary>
    Public Class OscMessengerVM
        Inherits StagehandVM

        Private ReadOnly _backingOscStagehand As OSCStagehand

        Public Sub New(osc As OSCStagehand, myTagsDelegate As MyTagsDelegate)
            MyBase.New(osc, myTagsDelegate)
            _backingOscStagehand = osc

            AddHandler _backingOscStagehand.PropertyChanged, AddressOf HandleBackingOscStagehandPropertyChanged
        End Sub

        Public ReadOnly Property BackingOscStagehand As OSCStagehand
            Get
                Return _backingOscStagehand
            End Get
        End Property

        Public Overrides ReadOnly Property StagehandStateDescription As String
            Get
                Return BackingOscStagehand.OSCMessengerState.StateName
            End Get
        End Property

        Public Overrides ReadOnly Property StagehandStateBrush As Brush
            Get
                Return Zenletix.SpikemarkWPF.Resources.StagehandBrushes.OscStateIcons(BackingOscStagehand.OSCMessengerState.GetType())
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
                Dim state As Object = BackingOscStagehand.OSCMessengerState
                If TypeOf state Is OSCMessengerStates.Complete Then Return MotionColors.FinishedBackgroundBrush
                If TypeOf state Is OSCMessengerStates.Running Then Return MotionColors.ActiveBackgroundBrush
                If TypeOf state Is OSCMessengerStates.MovementLoaded Then Return MotionColors.ArmedBackgroundBrush
                If TypeOf state Is OSCMessengerStates.Inactive Then Return MotionColors.SleepBackgroundBrush
                Return MotionColors.DisarmedBackgroundBrush
            End Get
        End Property

        ''' <summary>
        ''' The step gets an OSC message movement for this messenger; this view model is returned.
        ''' </summary>
        Public Overrides Function AddToSequenceStep(ByVal sequenceStepVM As SequenceStepVM) As IAddableToSequenceStep
            sequenceStepVM.BackingSequenceStep.AddNewOSCMovement(BackingOscStagehand)
            Return Me
        End Function

        ''' <summary>
        ''' The state drives the description, the brush, the icon and the border colour.
        ''' </summary>
        Private Sub HandleBackingOscStagehandPropertyChanged(sender As Object, e As System.ComponentModel.PropertyChangedEventArgs)
            If e.PropertyName = "OSCMessengerState" Then
                NotifyPropertyChanged("StagehandStateIconStyle")
                NotifyPropertyChanged("StagehandStateDescription")
                NotifyPropertyChanged("StagehandStateBrush")
                NotifyPropertyChanged("StateBorderColor")
            End If
        End Sub

    End Class
End Namespace
