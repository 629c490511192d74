' Defines named filters, each mapping a sequence of stagehand view models to those whose backing
' stagehand has a given connection status or flag. All nine are collected in one shared list, so
' every reader sees the same instances.
Imports Zenletix.SpikemarkCore
Imports Zenletix.SpikemarkWPF.ViewModels.Stagehands

Namespace Controls
Public Class StagehandFilters
    ''' <summary>
    ''' A status that is neither Connected nor Disconnected, such as Connecting, matches neither
    ''' filter.
    ''' </summary>
    Public Shared ReadOnly ConnectedFilter As New Filter(Of StagehandVM)("Connected", Function(stagehands) stagehands.Where(Function(stagehand) stagehand.BackingStagehand.Connection.Status = ConnectionState.Connected))
    Public Shared ReadOnly DisconnectedFilter As New Filter(Of StagehandVM)("Disconnected", Function(stagehands) stagehands.Where(Function(stagehand) stagehand.BackingStagehand.Connection.Status = ConnectionState.Disconnected))
    ''' <summary>
    ''' This is the only filter that materializes its result with ToList, so the flags are read when
    ''' it runs. The other filters return deferred queries that reread the flags on each
    ''' enumeration.
    ''' </summary>
    Public Shared ReadOnly FaultedFilter As New Filter(Of StagehandVM)("Faulted", Function(stagehands) stagehands.Where(Function(stagehand) stagehand.BackingStagehand.IsFaulted).ToList)
    Public Shared ReadOnly ActiveFilter As New Filter(Of StagehandVM)("Active", Function(stagehands) stagehands.Where(Function(stagehand) stagehand.BackingStagehand.Active))
    Public Shared ReadOnly InactiveFilter As New Filter(Of StagehandVM)("Inactive", Function(stagehands) stagehands.Where(Function(stagehand) stagehand.BackingStagehand.Active = False))
    Public Shared ReadOnly IdleFilter As New Filter(Of StagehandVM)("Idle", Function(stagehands) stagehands.Where(Function(stagehand) stagehand.BackingStagehand.IsIdle))
    Public Shared ReadOnly LoadedFilter As New Filter(Of StagehandVM)("Loaded", Function(stagehands) stagehands.Where(Function(stagehand) stagehand.BackingStagehand.IsLoaded))
    Public Shared ReadOnly RunningFilter As New Filter(Of StagehandVM)("Running", Function(stagehands) stagehands.Where(Function(stagehand) stagehand.BackingStagehand.IsRunning))
    Public Shared ReadOnly CompletedFilter As New Filter(Of StagehandVM)("Completed", Function(stagehands) stagehands.Where(Function(stagehand) stagehand.BackingStagehand.IsComplete))
    ''' <summary>
    ''' Holds the filters in declaration order. Both the property and the list are shared and
    ''' writable, so replacing or editing either affects every reader.
    ''' </summary>
    Public Shared Property Filters As New List(Of Filter(Of StagehandVM))({ConnectedFilter, DisconnectedFilter, FaultedFilter, ActiveFilter, InactiveFilter, IdleFilter, LoadedFilter, RunningFilter, CompletedFilter})
End Class
End Namespace
