' Builds the matching view model for a core Stagehand by testing its runtime type, handing each
' one the shared tag delegate. Motor groups also receive the motor lookup delegate. One
' StagehandFirmwareNoticeManager is created per factory and shared by every MotorVM it builds.
' UpdateAll re-points existing view models at this factory's tag delegate.
Imports ZENLETIX.DataStructures
Imports Zenletix.SpikemarkCore
Imports Zenletix.SpikemarkWPF.ViewModels.Stagehands

Namespace Models

    Public Class StagehandViewModelFactory
        Implements IViewModelFactory(Of Stagehand, StagehandVM)

        Private ReadOnly _stagehandsTagDelegate As StagehandVM.MyTagsDelegate
        Private ReadOnly _getMotorVmDelegate As MotorGroupVM.GetMotorVmDelegate
        Private ReadOnly _firmwareNoticeManager As StagehandFirmwareNoticeManager

        Public Sub New(stagehandsTagDelegate As StagehandVM.MyTagsDelegate, getMotorVmDelegate As MotorGroupVM.GetMotorVmDelegate)

            Me._stagehandsTagDelegate = stagehandsTagDelegate
            Me._getMotorVmDelegate = getMotorVmDelegate
            Me._firmwareNoticeManager = New StagehandFirmwareNoticeManager()

        End Sub

        Public Function Build(stagehand As Stagehand, ByVal ParamArray params() As Object) As StagehandVM Implements IViewModelFactory(Of Stagehand, StagehandVM).Build
            ' The optional first parameter is the parent motor group. It is Nothing when no
            ' parameter is given or the first one is not a MotorGroupVM, and only MotorVM uses it.
            Dim parentMotorGroup As MotorGroupVM = If(params.Length > 0, TryCast(params(0), MotorGroupVM), Nothing)

            ' The branches are tested in order, so a stagehand matching more than one type gets
            ' the first match; for example, OSCStagehand is tested before Messenger.
            If TypeOf stagehand Is MotorGroup Then
                Return New MotorGroupVM(stagehand, _getMotorVmDelegate, _stagehandsTagDelegate)

            ElseIf TypeOf stagehand Is Motor Then
                Return New MotorVM(stagehand, _stagehandsTagDelegate, parentMotorGroup) With {.FirmwareNoticeManager = Me._firmwareNoticeManager}

            ElseIf TypeOf stagehand Is Fx Then
                Return New FxVM(stagehand, _stagehandsTagDelegate)

            ElseIf TypeOf stagehand Is OSCStagehand Then
                Return New OscMessengerVM(stagehand, _stagehandsTagDelegate)

            ElseIf TypeOf stagehand Is Messenger Then
                Return New UdpMessengerVM(stagehand, _stagehandsTagDelegate)

            ElseIf TypeOf stagehand Is ModbusEffect Then
                Return New ModbusEffectVM(stagehand, _stagehandsTagDelegate)
            End If

            ' Stagehand types not listed above yield Nothing, so callers must handle a missing
            ' view model.
            Return Nothing
        End Function

        Public Sub UpdateAll(stagehands As IList(Of StagehandVM)) Implements IViewModelFactory(Of Stagehand, StagehandVM).UpdateAll
            Dim newStagehands As New UniqueObservableList(Of StagehandVM)
            For Each stagehandVm As StagehandVM In stagehands
                ' Each existing view model has its tag delegate replaced with this factory's
                ' delegate.
                stagehandVm.TagsDelegate = _stagehandsTagDelegate
                newStagehands.Add(stagehandVm)
            Next
        End Sub

    End Class
End Namespace
