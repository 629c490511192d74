Imports System.Collections.Specialized

Imports Zenletix.SpikemarkCore.ShowControlOutput

Namespace UDPShowControl
    ''' <summary>
    ''' Sends the position of each motor, and the packed inputs and outputs of each Fx, to Watchout
    ''' as setInput commands.
    ''' </summary>
    Public Class WatchoutController
        Inherits UDPShowControlController

        Private _includeTransitionRate As Boolean

        Public Sub New(collection As INotifyCollectionChanged, connection As IShowControlConnection)
            MyBase.New(collection, connection)
        End Sub

        ''' <summary>
        ''' Whether each setInput carries the time since the previous update as its transition time;
        ''' setting it sets it on every output.
        ''' </summary>
        Public Property IncludeTransitionRate As Boolean
            Get
                Return _includeTransitionRate
            End Get
            Set(value As Boolean)
                If value = _includeTransitionRate Then Exit Property
                _includeTransitionRate = value
                For Each output In Outputs.OfType(Of IWatchoutOutput)().ToList()
                    output.IncludeTransitionRate = value
                Next
                NotifyPropertyChanged("IncludeTransitionRate")
            End Set
        End Property

        Protected Overrides Function CreateOutput(stagehand As Stagehand) As BaseStagehandCommunicationOutput
            Dim output As BaseStagehandCommunicationOutput
            If TypeOf stagehand Is Motor Then
                output = New MotorPositionWatchoutOutput(stagehand)
            ElseIf TypeOf stagehand Is Fx Then
                output = New FxWatchoutOutput(stagehand)
            Else
                Return Nothing
            End If
            DirectCast(output, IWatchoutOutput).IncludeTransitionRate = IncludeTransitionRate
            output.ShowControlConnection = Connection
            Return output
        End Function

        Protected Overrides Sub CopySettingsFrom(other As UDPShowControlController)
            IncludeTransitionRate = DirectCast(other, WatchoutController).IncludeTransitionRate
        End Sub

    End Class
End Namespace
