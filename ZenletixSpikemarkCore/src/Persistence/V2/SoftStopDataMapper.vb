' Saves a soft-stop fx action as a fixed type tag, the target stagehand's ID and a debounce in
' seconds. It restores the action by parsing the debounce and the stagehand GUID, resolving the
' stagehand through Show, and constructing the action on it.
Imports System.Xml
Imports System.Xml.Linq
Imports Zenletix.SpikemarkCore.FxActions

Namespace Persistence.V2
    Public Class SoftStopDataMapper
        Implements IFxActionDataMapper

        Public Property Show As Show Implements IFxActionDataMapper.Show


        Public Sub Save(writer As XmlWriter, item As Object) Implements IDataMapper.Save
            Dim fx As SoftStopStagehandFxAction = DirectCast(item, SoftStopStagehandFxAction)
            writer.WriteStartElement("type")
            writer.WriteValue("softStopStagehandAction")
            writer.WriteEndElement()

            writer.WriteStartElement("stagehand")
            writer.WriteValue(fx.Stagehand.ID.ToString)
            writer.WriteEndElement()

            writer.WriteStartElement("debounce")
            writer.WriteValue(fx.DebounceSeconds)
            writer.WriteEndElement()

            fx.IsDirty = False
        End Sub

        Public Function Load(e As XElement) As IFXAction Implements IFxActionDataMapper.Load
            Return DirectCast(Create(e), IFXAction)
        End Function

        Public Function Create(e As XElement, Optional owner As Object = Nothing) As Object Implements IDataMapper.Create
            Dim debounce As Double
            ' Both debounce and stagehand are found with Descendants, so they may be nested
            ' anywhere below e, and the first match of each is used.
            XMLHelper.ParseDouble(debounce, e.Descendants("debounce").Value)

            Dim stagehandGuid As New Guid
            XMLHelper.ParseGUID(stagehandGuid, e.Descendants("stagehand").Value)
            Dim fx As New SoftStopStagehandFxAction(Show.Stagehands.GetById(stagehandGuid))
            fx.IsDirty = False
            ' The parsed debounce is applied after construction because the constructor takes only
            ' the stagehand.
            If fx IsNot Nothing Then fx.DebounceSeconds = debounce

            Return fx
        End Function
    End Class
End Namespace
