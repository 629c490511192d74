' Saves and loads delay triggers: the delay value is written in a delay element ahead of the
' common trigger elements, and loading builds a DelayTrigger through the base class before reading
' that value back.
#Region "Imports"

Imports System.Xml

#End Region ' Imports

Namespace Persistence.V3

    Public Class DelayTriggerDataMapper
        Inherits BaseTriggerDataMapper

#Region "Methods"

        Public Overrides Sub Save(ByVal writer As System.Xml.XmlWriter, ByVal item As Object)

            Dim dlTrig As Triggers.DelayTrigger
            dlTrig = CType(item, Triggers.DelayTrigger)

            writer.WriteStartElement("delay")
            writer.WriteValue(dlTrig.DelayMs)
            writer.WriteEndElement()

            ' Save common trigger stuff
            SaveBaseTriggerStuff(writer, dlTrig, "Delay")

        End Sub

        Public Overrides Function Load(ByVal e As System.Xml.Linq.XElement, executor As IGoable) As Triggers.BaseTrigger
            ' Must come before Create, because LoadBaseTriggerStuff registers the new trigger with
            ' this executor.
            _executor = executor
            Return CType(Create(e), Triggers.DelayTrigger)
        End Function

        Public Overrides Function Create(ByVal e As System.Xml.Linq.XElement, Optional owner As Object = Nothing) As Object

            ' The cast holds because the two Create...Trigger overrides below return
            ' DelayTriggers.
            Dim trigger As Triggers.DelayTrigger = CType(LoadBaseTriggerStuff(e), Triggers.DelayTrigger)

            ' Load delay-specific stuff
            trigger.DelayMs = e.<delay>.Value
            ' Cleared after the delay is set, so the loaded trigger starts clean.
            trigger.IsDirty = False

            Return trigger

        End Function

        Protected Overrides Function CreateChainedTrigger() As Triggers.BaseTrigger
            Return New Triggers.DelayTrigger(Me._guid, New Triggers.ChainedExecutionStrategy(Nothing))
        End Function

        Protected Overrides Function CreateIndependentTrigger() As Triggers.BaseTrigger
            Return New Triggers.DelayTrigger(_guid, New Triggers.IndependentExecutionStrategy(Nothing))
        End Function

#End Region ' Methods

    End Class

End Namespace
