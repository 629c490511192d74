Imports System.Xml
Imports System.Xml.Linq

Namespace Persistence.Common
''' <summary>
''' Maps a motor's LoadCell to the ld* elements of the motor element. The element names are the
''' ones MotorDataMapper writes, so either mapper reads what the other wrote.
''' </summary>
Public Class LoadCellDataMapper
    Implements ILoadCellDataMapper

    ''' <summary>
    ''' Set only by Load. Create fills _motor.LoadCell, so it must run after Load.
    ''' </summary>
    Private _motor As Motor

    ''' <summary>
    ''' Writes child elements into the element the caller has open.
    ''' </summary>
    Public Sub Save(ByVal writer As XmlWriter, ByVal item As Object) Implements IDataMapper.Save
        Dim loadCell As LoadCell = CType(item, LoadCell)

        writer.WriteStartElement("ldScaling")
        writer.WriteValue(loadCell.ScalingFactor)
        writer.WriteEndElement()

        writer.WriteStartElement("ldOffset")
        writer.WriteValue(loadCell.OffsetFactor)
        writer.WriteEndElement()

        writer.WriteStartElement("ldUnderweight")
        writer.WriteValue(loadCell.UnderweightThreshold)
        writer.WriteEndElement()

        writer.WriteStartElement("ldOverweight")
        writer.WriteValue(loadCell.OverweightThreshold)
        writer.WriteEndElement()

        writer.WriteStartElement("ldAuxWeight")
        writer.WriteValue(loadCell.AuxWeightThreshold)
        writer.WriteEndElement()

        writer.WriteStartElement("ldUnits")
        writer.WriteValue(CType(loadCell.Units, Integer))
        writer.WriteEndElement()

        loadCell.IsDirty = False
    End Sub

    ''' <summary>
    ''' Fills the motor's existing LoadCell in place and returns it.
    ''' </summary>
    Public Function Load(ByVal e As XElement, ByVal m As Motor) As LoadCell Implements ILoadCellDataMapper.Load
        _motor = m
        Return CType(Create(e), LoadCell)
    End Function

    Private Function Create(ByVal e As XElement, Optional ByVal owner As Object = Nothing) As Object Implements IDataMapper.Create
        Dim loadCell = _motor.LoadCell

        XMLHelper.ParseDouble(loadCell.ScalingFactor, e.Elements("ldScaling").Value)
        XMLHelper.ParseDouble(loadCell.OffsetFactor, e.Elements("ldOffset").Value)
        XMLHelper.ParseDouble(loadCell.UnderweightThreshold, e.Elements("ldUnderweight").Value)
        XMLHelper.ParseDouble(loadCell.OverweightThreshold, e.Elements("ldOverweight").Value)
        XMLHelper.ParseDouble(loadCell.AuxWeightThreshold, e.Elements("ldAuxWeight").Value)
        XMLHelper.ParseEnum(loadCell.Units, e.Elements("ldUnits").Value)

        loadCell.IsDirty = False
        Return loadCell
    End Function

End Class
End Namespace
