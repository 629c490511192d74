' Saves and loads triggers that watch an input number on an Fx. The input and the Fx identifier
' are written before the common trigger elements. On load, the Fx is looked up by identifier in
' the Show's stagehands, so Show must be set before Load.
#Region "Imports"

Imports System.Xml
Imports Zenletix.SpikemarkCore.Triggers
Imports Zenletix.SpikemarkCore.Movements

#End Region ' Imports

Namespace Persistence.V3

    Public Class FxInputTriggerDataMapper
        Inherits BaseTriggerDataMapper

#Region "Methods"

        Public Overrides Sub Save(ByVal writer As System.Xml.XmlWriter, ByVal item As Object)

            Dim FxInputTrig As Triggers.FxInputTrigger
            FxInputTrig = CType(item, Triggers.FxInputTrigger)

            writer.WriteStartElement("watchInput")
                writer.WriteValue(FxInputTrig.WatchInput)
            writer.WriteEndElement()

            writer.WriteStartElement("watchFx")
                ' When no Fx is set, Guid.Empty is written, so the watchFx element is always
                ' present.
                If FxInputTrig.Fx Is Nothing Then
                    writer.WriteValue(Guid.Empty.ToString)
                Else
                    writer.WriteValue(FxInputTrig.Fx.ID.ToString)
                End If
            writer.WriteEndElement()

            ' Save common trigger stuff
            SaveBaseTriggerStuff(writer, FxInputTrig, "FxInput")

        End Sub

        Public Overrides Function Load(ByVal e As System.Xml.Linq.XElement, executor As IGoable) As Triggers.BaseTrigger
            ' Set before Create, because LoadBaseTriggerStuff registers the trigger with this
            ' executor.
            _executor = executor
            Return CType(Create(e), Triggers.FxInputTrigger)
        End Function

        Public Overrides Function Create(ByVal e As System.Xml.Linq.XElement, Optional owner As Object = Nothing) As Object

            Dim trigger As Triggers.FxInputTrigger = CType(LoadBaseTriggerStuff(e), Triggers.FxInputTrigger)

            ' Load FxInput-specific stuff
            Dim inputNum As Integer
            XMLHelper.ParseInteger(inputNum, e.<watchInput>.Value)
            trigger.WatchInput = inputNum

            Dim fxID As Guid
            XMLHelper.ParseGUID(fxID, e.<watchFx>.Value)
            ' Resolves the Fx in the current Show, so the Fx must already be in Show.Stagehands
            ' for the reference to be restored; the cast requires the stagehand found to be an Fx.
            trigger.Fx = CType(Me.Show.Stagehands.GetById(fxID), Fx)
            trigger.IsDirty = False

            Return trigger

        End Function

        Protected Overrides Function CreateChainedTrigger() As Triggers.BaseTrigger
            Return New Triggers.FxInputTrigger(_guid, New Triggers.ChainedExecutionStrategy(Nothing))
        End Function

        Protected Overrides Function CreateIndependentTrigger() As Triggers.BaseTrigger
            Return New Triggers.FxInputTrigger(_guid, New Triggers.IndependentExecutionStrategy(Nothing))
        End Function

#End Region ' Methods

    End Class

End Namespace
