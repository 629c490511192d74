' Saves a position trigger as the watched position, the watched motor's ID and the shared
' base-trigger fields tagged Position. It rebuilds the trigger by letting the base mapper create
' it, then fills in the position and motor.
Imports Zenletix.SpikemarkCore.Triggers
Imports System.Xml.Linq

Namespace Persistence.V3
Public Class PositionTriggerDataMapper
   Inherits BaseTriggerDataMapper
    Public Overrides Sub Save(writer As Xml.XmlWriter, item As Object)
        Dim trigger = DirectCast(item, PositionTrigger)

        writer.WriteStartElement("watchPosition")
        writer.WriteValue(trigger.WatchPosition)
		writer.WriteEndElement()

		writer.WriteStartElement("watchMotor")
		If trigger.Motor Is Nothing Then
			' With no motor, Guid.Empty is written; Create passes whatever Guid it reads to the
			' stagehand lookup.
			writer.WriteValue(Guid.Empty.ToString)
		Else
        	writer.WriteValue(trigger.Motor.ID.ToString)
		End If
		writer.WriteEndElement()

        SaveBaseTriggerStuff(writer, trigger, "Position")
    End Sub

    Public Overrides Function Load(e As XElement, executor As IGoable) As BaseTrigger
        _executor = executor
        Return Create(e)
    End Function

    Public Overrides Function Create(e As XElement, Optional owner As Object = Nothing) As Object
        ' The cast requires the base loader to return a PositionTrigger, such as those from the
        ' factories below.
        Dim trigger = DirectCast(LoadBaseTriggerStuff(e), PositionTrigger)

        Dim pos As Double
        ParseDouble(pos, e.Elements("watchPosition").Value)
        trigger.WatchPosition = pos

        Dim motorID As Guid
        ParseGUID(motorID, e.Elements("watchMotor").Value)

        trigger.Motor = Show.Stagehands.GetById(motorID)

        trigger.IsDirty = False
        Return trigger
    End Function



    Protected Overrides Function CreateChainedTrigger() As BaseTrigger
        Return New PositionTrigger(_guid, New ChainedExecutionStrategy)
    End Function

    Protected Overrides Function CreateIndependentTrigger() As BaseTrigger
        Return New PositionTrigger(_guid, New IndependentExecutionStrategy)
    End Function

End Class
End Namespace
