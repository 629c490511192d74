Imports System.Collections.Specialized

Imports Zenletix.SpikemarkCore.ShowControlOutput

Namespace OpenSoundControl
    ''' <summary>
    ''' Sends the position of each active motor output as one OSC message per update, on the
    ''' output's Address with a single float argument.
    ''' </summary>
    Public Class OSCController
        Inherits UDPShowControl.UDPShowControlController

        Public Sub New(collection As INotifyCollectionChanged, connection As IShowControlConnection)
            MyBase.New(collection, connection)
        End Sub

        Protected Overrides Function CreateOutput(stagehand As Stagehand) As BaseStagehandCommunicationOutput
            If Not TypeOf stagehand Is Motor Then Return Nothing
            Dim output As New MotorPositionOSCOutput(stagehand)
            output.ShowControlConnection = Connection
            Return output
        End Function

        ''' <summary>
        ''' Each output builds its message in Update; the encoded message is queued here.
        ''' </summary>
        Protected Overrides Sub UpdateOutputs(tick As Integer)
            For Each output In Outputs.OfType(Of MotorPositionOSCOutput)().ToArray()
                output.Update(tick)
                If output.IsActive AndAlso output.OSCMessage IsNot Nothing Then
                    Connection.AddBytesToQueue(output.OSCMessage.EncodeMessage())
                End If
            Next
        End Sub

        Protected Overrides Sub CopyOutputSettings(source As BaseStagehandCommunicationOutput, target As BaseStagehandCommunicationOutput)
            Dim sourceOutput As MotorPositionOSCOutput = DirectCast(source, MotorPositionOSCOutput)
            Dim targetOutput As MotorPositionOSCOutput = DirectCast(target, MotorPositionOSCOutput)
            targetOutput.Address = sourceOutput.Address
            targetOutput.Scaling = sourceOutput.Scaling
        End Sub

    End Class
End Namespace
