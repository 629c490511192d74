' Writes an Fx movement as XML (the stagehand's name and identifier, the move identifier and an Fx
' spike with four outputs) and rebuilds the movement from them. Load keeps the owning sequence
' step from its parameters in _sqStep, then calls Create, which resolves the Fx in the Show,
' rebuilds the spike and adds the new move to that step's children.
#Region "Imports"

Imports System.Xml
Imports Zenletix.SpikemarkCore.Movements
Imports Zenletix.SpikemarkCore.Spikes

#End Region ' Imports

Namespace Persistence.V3

    Public Class FxMoveDataMapper3
        Implements IFxMoveDataMapper

#Region "Members"

        ''' <summary>
        ''' Set by Load and read by Create, so Create must run after a Load has supplied the step.
        ''' </summary>
        Private _sqStep As SequenceStep

#End Region ' Members

#Region "Properties"

        Public Property Show As Show Implements IFxMoveDataMapper.Show

#End Region ' Properties

#Region "Methods"

        Public Sub Save(ByVal writer As System.Xml.XmlWriter, ByVal item As Object) Implements IDataMapper.Save

            Dim fxMove As FxMovement
            fxMove = CType(item, FxMovement)

            writer.WriteStartElement("fxName")
                writer.WriteValue(fxMove.Stagehand.Name)
            writer.WriteEndElement()

            writer.WriteStartElement("fxID")
                writer.WriteValue(fxMove.Stagehand.ID.ToString)
            writer.WriteEndElement()

            writer.WriteStartElement("moveID")
                writer.WriteValue(fxMove.Guid.ToString)
            writer.WriteEndElement()

            ' Position must be an FxSpike, or the cast throws InvalidCastException.
            Dim fxSpk = CType(fxMove.Position, FxSpike)
            writer.WriteStartElement("spike")
            writer.WriteStartElement("id") : writer.WriteValue(fxSpk.ID.ToString) : writer.WriteEndElement()
            ' Outputs are written as their integer values, which Create parses back into the enum
            ' properties.
            writer.WriteStartElement("output1") : writer.WriteValue(CInt(fxSpk.Output1)) : writer.WriteEndElement()
            writer.WriteStartElement("output2") : writer.WriteValue(CInt(fxSpk.Output2)) : writer.WriteEndElement()
            writer.WriteStartElement("output3") : writer.WriteValue(CInt(fxSpk.Output3)) : writer.WriteEndElement()
            writer.WriteStartElement("output4") : writer.WriteValue(CInt(fxSpk.Output4)) : writer.WriteEndElement()
            writer.WriteEndElement()

            ' Set dirty flag
            fxMove.Position.IsDirty = False
            fxMove.IsDirty = False

        End Sub

        Public Function Load(Of T)(e As XElement, params As IStagehandMoveLoadParameters) As T Implements IFxMoveDataMapper.Load
            _sqStep = CType(params.Owner, SequenceStep)
            ' The Object from Create is converted to T on return, so T must be a type the movement
            ' converts to.
            Return Create(e)
        End Function

        Public Function Create(ByVal e As System.Xml.Linq.XElement, Optional owner As Object = Nothing) As Object Implements IDataMapper.Create

            Dim fxID As Guid
            XMLHelper.ParseGUID(fxID, e.<fxID>.Value)

            ' Load Fx
            Dim oFx As Stagehand = Me.Show.Stagehands.GetById(fxID)

            ' Parse Move GUID from file
            Dim moveID As Guid
            XMLHelper.ParseGUID(moveID, e.<moveID>.Value)

            ' Create the move
            Dim fxMove = New FxMovement(CType(oFx, Fx), moveID)

            ' Load fx spike
            Dim spikeElt = e.Descendants("spike")
            ' Descendants searches every depth below e, and First throws InvalidOperationException
            ' if no spike element exists.
            Dim fxSpk = New FxSpike
            With fxSpk
                XMLHelper.ParseEnum(.Output1, spikeElt.First.<output1>.Value)
                XMLHelper.ParseEnum(.Output2, spikeElt.First.<output2>.Value)
                XMLHelper.ParseEnum(.Output3, spikeElt.First.<output3>.Value)
                XMLHelper.ParseEnum(.Output4, spikeElt.First.<output4>.Value)
            End With

            ' Set fx spike
            fxMove.Position = fxSpk
            ' The move is attached here, so every Create adds it to the step from the last Load.
            _sqStep.Children.Add(fxMove)

            ' Set dirty flags
            fxSpk.IsDirty = False
            fxMove.IsDirty = False

            ' Return the move
            Return fxMove

        End Function

#End Region ' Methods

    End Class

End Namespace
