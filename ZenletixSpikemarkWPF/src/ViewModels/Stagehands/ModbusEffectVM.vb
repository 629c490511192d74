#Region "libraries"

Imports System.Windows
Imports System.Windows.Media
Imports Zenletix.SpikemarkCore
#End Region

Namespace ViewModels.Stagehands

    ''' <summary>
    ''' view model for ModbusEffect Stagehand
    ''' </summary>
    ''' <remarks></remarks>
    Public Class ModbusEffectVM
        Inherits StagehandVM
#Region "fields"

        ' backing modbusEffect stagehand object
        Private ReadOnly _backingModbusEffect As ModbusEffect

#End Region

#Region "properties"

        Public ReadOnly Property BackingModbusEffect As ModbusEffect
            Get
                Return _backingModbusEffect
            End Get
        End Property

        ''' <summary>
        ''' name of the current state of the backing modbus effect
        ''' </summary>
        ''' <remarks></remarks>
        Public Overrides ReadOnly Property StagehandStateDescription As String
            Get
                Return BackingModbusEffect.State.StateName
            End Get
        End Property

        ''' <summary>
        ''' brush resource for the current state of the backing modbus effect
        ''' </summary>
        ''' <remarks></remarks>
        Public Overrides ReadOnly Property StagehandStateBrush As Brush
            Get
                ' The state's runtime type is the lookup key, so each concrete state class needs
                ' an entry in ModbusStateIcons.
                Return Zenletix.SpikemarkWPF.Resources.StagehandBrushes.ModbusStateIcons(BackingModbusEffect.State.GetType())
            End Get
        End Property

        ''' <summary>
        ''' border color for the current state of the backing modbus effect
        ''' </summary>
        ''' <remarks></remarks>
        Public Overrides ReadOnly Property StateBorderColor As SolidColorBrush
            Get
                ' The checks run in order against the runtime type. A state that derives from an
                ' earlier listed type gets that earlier brush. A state matching none of them gets
                ' the Idle brush.
                If TypeOf BackingModbusEffect.State Is ModbusEffectStates.Complete Then
                    Return MotionColors.FinishedBackgroundBrush
                ElseIf TypeOf BackingModbusEffect.State Is ModbusEffectStates.Disconnected Then
                    Return MotionColors.UnknownBackgroundBrush
                ElseIf TypeOf BackingModbusEffect.State Is ModbusEffectStates.Faulted Then
                    Return MotionColors.AbortedBackgroundBrush
                ElseIf TypeOf BackingModbusEffect.State Is ModbusEffectStates.Idle Then
                    Return MotionColors.DisarmedBackgroundBrush
                ElseIf TypeOf BackingModbusEffect.State Is ModbusEffectStates.Running Then
                    Return MotionColors.ActiveBackgroundBrush
                ElseIf TypeOf BackingModbusEffect.State Is ModbusEffectStates.MovementLoaded Then
                    Return MotionColors.ArmedBackgroundBrush
                ElseIf TypeOf BackingModbusEffect.State Is ModbusEffectStates.Inactive Then
                    Return MotionColors.SleepBackgroundBrush
                Else
                    Return MotionColors.DisarmedBackgroundBrush
                End If
            End Get
        End Property

        ''' <summary>
        ''' style of the status icon
        ''' </summary>
        ''' <remarks></remarks>
        Public Overrides ReadOnly Property StagehandStateIconStyle As Style
            Get
                ' TryCast gives Nothing if the resource is not a Style. A missing key still throws
                ' inside FindResource.
                Return TryCast(Application.Current.FindResource("ModbusStagehandStatusIconStyle"), Style)
            End Get
        End Property

#End Region

#Region "constructors and initialization"

        ''' <summary>
        ''' constructor. store backing modbus stagehand and init
        ''' </summary>
        ''' <param name="modbus"></param>
        ''' <remarks></remarks>
        Public Sub New(modbus As ModbusEffect, myTagsDelegate As MyTagsDelegate)
            MyBase.New(modbus, myTagsDelegate)
            _backingModbusEffect = modbus

            ' Subscribed only after the base constructor has wired its own handlers to the same
            ' stagehand.
            AddHandler _backingModbusEffect.PropertyChanged, AddressOf HandleBackingModbusEffectPropertyChanged
        End Sub

#End Region

#Region "public methods"

        ''' <summary>
        ''' The step receives the effect itself as a coil-write movement. This view model, not the
        ''' new movement, is returned to the caller.
        ''' </summary>
        Public Overrides Function AddToSequenceStep(ByVal sequenceStepVM As SequenceStepVM) As IAddableToSequenceStep
            ' pass self to step so that step knows what to do with self
            sequenceStepVM.BackingSequenceStep.AddNewModbusWriteCoilMovement(BackingModbusEffect)

            Return Me
        End Function

#End Region

#Region "private methods"

        ''' <summary>
        ''' State drives the style, description and border colour, so one State change must refresh
        ''' all three.
        ''' </summary>
        Private Sub HandleBackingModbusEffectPropertyChanged(sender As Object, e As System.ComponentModel.PropertyChangedEventArgs)
            If e.PropertyName = "State" Then
                NotifyPropertyChanged("StagehandStateIconStyle")
            End If
            If e.PropertyName = "State" Then
                NotifyPropertyChanged("StagehandStateDescription")
            End If
            If e.PropertyName = "State" Then
                NotifyPropertyChanged("StateBorderColor")
            End If
        End Sub


#End Region

    End Class

End Namespace
