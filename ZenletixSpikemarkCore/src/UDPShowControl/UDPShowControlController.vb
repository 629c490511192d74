Imports System.Collections.Specialized
Imports System.Threading

Imports ZENLETIX.Logging

Imports Zenletix.SpikemarkCore.ShowControlOutput

Namespace UDPShowControl
    ''' <summary>
    ''' Keeps one output per motor of the watched collection and, every UpdateDataIntervalMs while
    ''' the connection is sending, updates the outputs, which queue their text on the connection.
    ''' The Watchout, OSC and PSN controllers build on it: they make their own outputs and decide
    ''' what an update sends.
    ''' </summary>
    Public Class UDPShowControlController
        Inherits BaseCommunicationController

        Public Const DEFAULT_UPDATE_DATA_INTERVAL_MS As Integer = 33

        ''' <summary>
        ''' The same default as MotorPositionUDPOutput's own.
        ''' </summary>
        Private _outputPattern As String = "{name} - {position}:{speed}"
        Private _updateDataIntervalMs As Integer = DEFAULT_UPDATE_DATA_INTERVAL_MS
        Private ReadOnly _updateTimer As Timer
        Private ReadOnly _updateLock As New Object

        Public Sub New(collection As INotifyCollectionChanged, connection As IShowControlConnection)
            MyBase.New(collection)
            Me.Connection = connection
            _updateTimer = New Timer(AddressOf UpdateTimerElapsed, Nothing, _updateDataIntervalMs, _updateDataIntervalMs)
        End Sub

#Region "Properties"
        ''' <summary>
        ''' Milliseconds between two updates of the outputs.
        ''' </summary>
        Public Property UpdateDataIntervalMs As Integer
            Get
                Return _updateDataIntervalMs
            End Get
            Set(value As Integer)
                If value = _updateDataIntervalMs Then Exit Property
                _updateDataIntervalMs = value
                _updateTimer.Change(value, value)
                NotifyPropertyChanged("UpdateDataIntervalMs")
            End Set
        End Property

        ''' <summary>
        ''' The text pattern of every text output; setting it sets it on each of them.
        ''' </summary>
        Public Property OutputPattern As String
            Get
                Return _outputPattern
            End Get
            Set(value As String)
                If value = _outputPattern Then Exit Property
                _outputPattern = value
                For Each output In Outputs.OfType(Of IUDPOutput)().ToList()
                    output.OutputPattern = value
                Next
                NotifyPropertyChanged("OutputPattern")
            End Set
        End Property
#End Region

#Region "Outputs"
        ''' <summary>
        ''' Renames the stagehand's output, or makes one when it has none. Returns Nothing for a
        ''' stagehand this controller makes no output for.
        ''' </summary>
        Public Function InsertOrRenameOutput(stagehand As Stagehand, name As String) As BaseStagehandCommunicationOutput
            Dim output As BaseStagehandCommunicationOutput = FindOutput(stagehand)
            If output Is Nothing Then
                output = CreateOutput(stagehand)
                If output Is Nothing Then Return Nothing
                _outputs.Add(output)
            End If
            output.OutputName = name
            Return output
        End Function

        Private Function FindOutput(stagehand As Stagehand) As BaseStagehandCommunicationOutput
            Return _outputs.OfType(Of BaseStagehandCommunicationOutput)().FirstOrDefault(Function(o) o.Stagehand Is stagehand)
        End Function

        ''' <summary>
        ''' A text output for a motor, sending on this controller's connection; Nothing for any other
        ''' stagehand.
        ''' </summary>
        Protected Overridable Function CreateOutput(stagehand As Stagehand) As BaseStagehandCommunicationOutput
            If Not TypeOf stagehand Is Motor Then Return Nothing
            Dim output As New MotorPositionUDPOutput(stagehand)
            output.OutputPattern = OutputPattern
            output.ShowControlConnection = Connection
            Return output
        End Function

        Protected Overrides Sub AddNewOutput(items As IList)
            For Each item In items
                Dim stagehand As Stagehand = TryCast(item, Stagehand)
                If stagehand Is Nothing OrElse FindOutput(stagehand) IsNot Nothing Then Continue For
                Dim output As BaseStagehandCommunicationOutput = CreateOutput(stagehand)
                If output IsNot Nothing Then _outputs.Add(output)
            Next
        End Sub

        Protected Overrides Sub RemoveOutputs(items As IList)
            For Each item In items
                For Each output In _outputs.OfType(Of BaseStagehandCommunicationOutput)().Where(Function(o) o.Stagehand Is item).ToList()
                    RemoveOutput(output)
                Next
            Next
        End Sub

        Protected Overrides Sub RemoveOutput(output As BaseCommunicationOutput)
            output.UnregisterFromUpdates()
            _outputs.Remove(output)
        End Sub

        Protected Overrides Sub RemoveAllOutputs()
            For Each output In _outputs.ToList()
                RemoveOutput(output)
            Next
        End Sub
#End Region

#Region "Copy"
        ''' <summary>
        ''' Takes over the other controller's address, port, interval and settings, and the names and
        ''' active flags of its outputs (outputs are matched by stagehand).
        ''' </summary>
        Public Overrides Sub CopyFrom(controller As BaseCommunicationController)
            Dim other As UDPShowControlController = DirectCast(controller, UDPShowControlController)
            Connection.RemoteAddress = other.Connection.RemoteAddress
            Connection.Port = other.Connection.Port
            UpdateDataIntervalMs = other.UpdateDataIntervalMs
            CopySettingsFrom(other)

            For Each otherOutput As BaseStagehandCommunicationOutput In other.Outputs.ToList()
                If otherOutput.Stagehand Is Nothing Then Continue For
                Dim output As BaseStagehandCommunicationOutput = InsertOrRenameOutput(otherOutput.Stagehand, otherOutput.OutputName)
                If output Is Nothing Then Continue For
                output.IsActive = otherOutput.IsActive
                CopyOutputSettings(otherOutput, output)
            Next
        End Sub

        Protected Overridable Sub CopySettingsFrom(other As UDPShowControlController)
            OutputPattern = other.OutputPattern
        End Sub

        Protected Overridable Sub CopyOutputSettings(source As BaseStagehandCommunicationOutput, target As BaseStagehandCommunicationOutput)
        End Sub
#End Region

#Region "Updates"
        ''' <summary>
        ''' Runs on a thread-pool thread. Nothing is updated while the connection is not sending, and
        ''' a tick that comes while the previous update still runs is skipped.
        ''' </summary>
        Private Sub UpdateTimerElapsed(state As Object)
            If Connection Is Nothing OrElse Not Connection.IsSending Then Return
            If Not Monitor.TryEnter(_updateLock) Then Return
            Try
                UpdateOutputs(Environment.TickCount)
            Catch ex As Exception
                ActivityLog.LogException(ex)
            Finally
                Monitor.Exit(_updateLock)
            End Try
        End Sub

        ''' <summary>
        ''' Updates every output; each text output queues its own message.
        ''' </summary>
        Protected Overridable Sub UpdateOutputs(tick As Integer)
            For Each output In Outputs.ToArray()
                output.Update(tick)
            Next
        End Sub
#End Region

    End Class
End Namespace
