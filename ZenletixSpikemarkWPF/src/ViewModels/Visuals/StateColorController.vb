' Keeps a subscription to a motor view model's property notifications and calls UpdateColor
' whenever its StateColorBrush changes or a different target visual is assigned.
Imports System.ComponentModel
Imports Zenletix.SpikemarkWPF.ViewModels.Stagehands

Namespace ViewModels.Visuals
    Public Class StateColorController

        Private _motorVm As MotorVM
        Public Property MotorVM As MotorVM
            Get
                Return _motorVm
            End Get
            Set(value As MotorVM)
                ' Once set, a motor view model is required; Nothing is rejected rather than
                ' clearing the subscription.
                If value Is Nothing Then
                    Throw New ArgumentNullException(NameOf(value), "MotorVM cannot be null.")
                End If
                ' Assigning the same instance again does nothing, so the handler is never attached
                ' twice, and a replacement first detaches the handler from the old instance.
                If Not (_motorVm Is value) Then
                    If _motorVm IsNot Nothing Then
                        RemoveHandler _motorVm.PropertyChanged, AddressOf OnMotorVmPropertyChanged
                    End If
                    _motorVm = value
                    AddHandler _motorVm.PropertyChanged, AddressOf OnMotorVmPropertyChanged
                End If
            End Set
        End Property

        Private _targetVisual As ISceneryVisual
        Public Property TargetVisual As ISceneryVisual
            Get
                Return _targetVisual
            End Get
            Set(value As ISceneryVisual)
                ' Nothing is accepted here, and UpdateColor runs only when the reference actually
                ' changes.
                If Not (value Is _targetVisual) Then
                    _targetVisual = value
                    UpdateColor()
                End If
            End Set
        End Property

        Private Sub AddStateColorOutline()

        End Sub

        Private Sub UpdateColor()

        End Sub

        Private Sub OnMotorVmPropertyChanged(sender As Object, e As PropertyChangedEventArgs)
            If e.PropertyName = NameOf(MotorVM.StateColorBrush) Then
                UpdateColor()
            End If
        End Sub
    End Class

End Namespace
