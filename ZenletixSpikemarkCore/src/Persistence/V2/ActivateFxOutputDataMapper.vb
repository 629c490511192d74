' Writes an activate-output effect action to XML and reads it back. Save tags the element with its
' type, records the effect stagehand's ID, output number and debounce seconds, and then marks the
' action clean. Create reads those values back and resolves the stagehand through Show, which must
' be set first.
Imports Zenletix.SpikemarkCore.FxActions
Namespace Persistence.V2
Public Class ActivateFxOutputDataMapper : Implements IFxActionDataMapper

    Public Property Show As Show Implements IFxActionDataMapper.Show

    Public Sub Save(writer As System.Xml.XmlWriter, item As Object) Implements IDataMapper.Save

        Dim action As ActivateOutputFxAction = CType(item, ActivateOutputFxAction)

        writer.WriteStartElement("type")
        writer.WriteValue("activateOutputAction")
        writer.WriteEndElement()

        writer.WriteStartElement("stagehand")
        writer.WriteValue(action.Fx.ID.ToString)
        writer.WriteEndElement()

        writer.WriteStartElement("output")
        writer.WriteValue(action.Output)
        writer.WriteEndElement()

        writer.WriteStartElement("debounce")
        writer.WriteValue(action.DebounceSeconds)
        writer.WriteEndElement()

        action.IsDirty = False

    End Sub

    Public Function Load(e As XElement) As IFXAction Implements IFxActionDataMapper.Load

        Return CType(Create(e), IFXAction)

    End Function

    Private Function Create(e As XElement, Optional owner As Object = Nothing) As Object Implements IDataMapper.Create
        Dim db As Double
        ' Descendants searches at any depth, and .Value takes the text of the first match.
        XMLHelper.ParseDouble(db, e.Descendants(XName.Get("debounce", "")).Value)
        Dim stg As Guid
        XMLHelper.ParseGUID(stg, e.Descendants(XName.Get("stagehand", "")).Value)
        Dim outputNumber As Integer
        XMLHelper.ParseInteger(outputNumber, e.Descendants(XName.Get("output", "")).Value)

        ' The looked-up stagehand is cast to Fx; a stagehand of another type makes CType throw
        ' InvalidCastException.
        Dim action = New ActivateOutputFxAction(CType(Show.Stagehands.GetById(stg), Fx), outputNumber, True)

        action.IsDirty = False
        If action IsNot Nothing Then
            action.DebounceSeconds = db
        End If

        Return action

    End Function


End Class
End Namespace
