' Turns an AggregateSpike into a Spike and hands it to the current quick cue manager. CanExecute
' accepts only AggregateSpike parameters, and only while that manager is not running. The
' constructor subscribes to the provider's QuickCueManagerChanged event, so bound controls
' re-query whenever the manager is replaced. When the aggregate has a seed spike, Execute builds
' the view model from that seed. Otherwise it uses the aggregate's value alone.
Imports ZENLETIX.Logging
Imports Zenletix.SpikemarkCore
Imports Zenletix.SpikemarkCore.Shortcuts
Imports Zenletix.SpikemarkCore.Spikes
Imports Zenletix.SpikemarkWPF.Models
Imports Zenletix.SpikemarkWPF.ViewModels
Imports Zenletix.SpikemarkWPF.ViewModels.Movements

Namespace Commands
    Public Class LoadSpikeIntoQuickCueCommand
        Inherits BaseCommand

        Private ReadOnly _managerProvider As IQuickCueManagerProvider

        Public Sub New(ByVal managerProvider As IQuickCueManagerProvider)
            _managerProvider = managerProvider
            AddHandler _managerProvider.QuickCueManagerChanged, AddressOf HandleQuickCueManagerChanged
        End Sub

        Public Overrides Function CanExecute(ByVal parameter As Object) As Boolean
            If Not TypeOf parameter Is AggregateSpike Then Return False
            ' The manager is read from the provider on every call, so after a swap the check
            ' reflects the new manager's running state.
            Return Not _managerProvider.QuickCueManager.State.IsRunning
        End Function

        Public Overrides Sub Execute(ByVal parameter As Object)
            ActivityLog.LogInfo("Load Spike Into Quick Cue Command", "Execute")
            Dim aggregateSpike = DirectCast(parameter, AggregateSpike)

            ' This default, built only from the aggregate's Value, is kept when there is no seed
            ' spike.
            Dim spike = New SpikeVM(New Spike(aggregateSpike.Value))


            If (Not aggregateSpike.SeedSpike Is Nothing) Then
                spike = New SpikeVM(New Spike(aggregateSpike.SeedSpike.Value), aggregateSpike.SeedSpike.PositionValueProvider, 'Basing the new spike on the old one so that it keeps the same motor 
                                                                                  aggregateSpike.SeedSpike.MotionParameterProvider)

                spike.Type = aggregateSpike.SeedSpike.Type
                ' The aggregate's Value, Factor and Offset override what the seed-based spike was
                ' created with. Only Type is taken from the seed.
                spike.Value = aggregateSpike.Value
                spike.Factor = aggregateSpike.Factor
                spike.Offset = aggregateSpike.Offset
                ' This is called after all four properties are assigned, so the invalidation
                ' follows the last change.
                spike.BackingSpike.InvalidateValue()
            End If


            ' Only the BackingSpike is handed over, not the SpikeVM wrapper.
            _managerProvider.QuickCueManager.SetSpike(spike.BackingSpike)
        End Sub

        ''' <summary>
        ''' Passes Nothing for both sender and arguments when re-raising.
        ''' </summary>
        Private Sub HandleQuickCueManagerChanged()
            RaiseCanExecuteChanged(Nothing, Nothing)
        End Sub
    End Class
End Namespace
