' Saves and restores one Fx movement in a cue: the Fx's name and ID, plus a spike element holding
' the spike ID and four output values written as integers. Load stores the owning OldCue from its
' parameters in a field, then Create looks the Fx up in Show by fxID, builds an OldFxMovement for
' that cue and fills a new FxSpike from output1 to output4. The field links the two calls, so
' Create depends on Load having set it first.
Imports System.Xml
Imports System.Xml.Linq
Imports Zenletix.SpikemarkCore.Persistence.V2.Models
Imports Zenletix.SpikemarkCore.Spikes

Namespace Persistence.V2
    Public Class FxMoveDataMapper
        Implements IFxMoveDataMapper

        ''' <summary>
        ''' Set by Load and read by Create as the cue the new movement belongs to.
        ''' </summary>
        Private _oldCue As OldCue

        Public Sub Save(ByVal writer As XmlWriter, ByVal item As Object) Implements IFxMoveDataMapper.Save
            Dim oldFxMovement = DirectCast(item, OldFxMovement)

            writer.WriteStartElement("fxName")
            writer.WriteValue(oldFxMovement.Stagehand.Name)
            writer.WriteEndElement() 'FX Name

            writer.WriteStartElement("fxID")
            writer.WriteValue(oldFxMovement.Stagehand.ID.ToString)
            writer.WriteEndElement() 'FX ID

            'spike
            Dim spike As FxSpike = DirectCast(oldFxMovement.Position, FxSpike)
            ' Each output is written as its integer value, which is the form the ParseEnum calls
            ' in Create read back and convert with CInt.
            writer.WriteStartElement("spike")
            writer.WriteStartElement("id")
            writer.WriteValue(spike.ID.ToString)
            writer.WriteEndElement() 'id

            writer.WriteStartElement("output1")
            writer.WriteValue(CInt(spike.Output1))
            writer.WriteEndElement()

            writer.WriteStartElement("output2")
            writer.WriteValue(CInt(spike.Output2))
            writer.WriteEndElement()

            writer.WriteStartElement("output3")
            writer.WriteValue(CInt(spike.Output3))
            writer.WriteEndElement()

            writer.WriteStartElement("output4")
            writer.WriteValue(CInt(spike.Output4))
            writer.WriteEndElement()
            writer.WriteEndElement() 'spike

        End Sub

        Public Property Show As Show Implements IFxMoveDataMapper.Show

        ''' <summary>
        ''' params.Owner must be an OldCue or the DirectCast throws an InvalidCastException.
        ''' </summary>
        Public Function Load(Of T)(e As XElement, params As IStagehandMoveLoadParameters) As T Implements IFxMoveDataMapper.Load
            _oldCue = DirectCast(params.Owner, OldCue)
            Return Create(e)
        End Function
        Private Function Create(e As XElement, Optional owner As Object = Nothing) As Object Implements IDataMapper.Create
            Dim fxID As Guid
            ' Elements reads only direct children of e, while the spike lookup below uses
            ' Descendants.
            XMLHelper.ParseGUID(fxID, e.Elements("fxID").Value)
            Dim fx As Stagehand = Me.Show.Stagehands.GetById(fxID)
            Dim fxMovement As New OldFxMovement(DirectCast(fx, Fx), _oldCue)


            Dim spikeNode = e.Descendants("spike")
            Dim fxSpike As New FxSpike
            Dim output As Object

            ' output starts out holding the spike's current value, is passed to ParseEnum, and its
            ' result is converted back to an integer.
            output = fxSpike.Output1
            XMLHelper.ParseEnum(output, spikeNode.First.Elements("output1").Value)
            fxSpike.Output1 = CInt(output)

            output = fxSpike.Output2
            XMLHelper.ParseEnum(output, spikeNode.First.Elements("output2").Value)
            fxSpike.Output2 = CInt(output)

            output = fxSpike.Output3
            XMLHelper.ParseEnum(output, spikeNode.First.Elements("output3").Value)
            fxSpike.Output3 = CInt(output)

            output = fxSpike.Output4
            XMLHelper.ParseEnum(output, spikeNode.First.Elements("output4").Value)
            fxSpike.Output4 = CInt(output)

            fxMovement.Position = fxSpike

            ' The dirty flags are cleared after FxStateChanged runs, so a freshly loaded movement
            ' and spike start out unmodified whatever that call does to them.
            fxMovement.FxStateChanged()
            fxSpike.IsDirty = False
            fxMovement.IsDirty = False

            Return fxMovement
        End Function

    End Class

End Namespace
