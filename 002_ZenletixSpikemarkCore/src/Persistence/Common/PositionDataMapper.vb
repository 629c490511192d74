Imports System.Xml
Imports System.Xml.Linq

Namespace Persistence.Common
''' <summary>
''' Maps a motor's Position to the position elements of the motor element. The element names are
''' the ones MotorDataMapper writes, so either mapper reads what the other wrote.
''' </summary>
Public Class PositionDataMapper
    Implements IPositionDataMapper

    ''' <summary>
    ''' Set only by Load. Create fills _motor.Position, so it must run after Load.
    ''' </summary>
    Private _motor As Motor

    ''' <summary>
    ''' Writes child elements into the element the caller has open.
    ''' </summary>
    Public Sub Save(ByVal writer As XmlWriter, ByVal item As Object) Implements IDataMapper.Save
        Dim position As Position = CType(item, Position)

        writer.WriteStartElement("positionScale")
        writer.WriteValue(position.Scale)
        writer.WriteEndElement()

        writer.WriteStartElement("positionUnits")
        writer.WriteValue(CType(position.Units, Integer))
        writer.WriteEndElement()

        writer.WriteStartElement("maxFwdPosition")
        writer.WriteValue(position.MaxForward)
        writer.WriteEndElement()

        writer.WriteStartElement("minRevPosition")
        writer.WriteValue(position.MinReverse)
        writer.WriteEndElement()

        writer.WriteStartElement("abortPosError")
        writer.WriteValue(position.AbortOnPositionError)
        writer.WriteEndElement()

        writer.WriteStartElement("maxPositionError")
        writer.WriteValue(position.MaxError)
        writer.WriteEndElement()

        writer.WriteStartElement("targetTolerance")
        writer.WriteValue(position.Tolerance)
        writer.WriteEndElement()

        writer.WriteStartElement("positionLagTime")
        writer.WriteValue(position.LagTime)
        writer.WriteEndElement()

        writer.WriteStartElement("isAbsoluteEncoder")
        writer.WriteValue(position.IsAbsoluteEncoder)
        writer.WriteEndElement()

        writer.WriteStartElement("absoluteEncoderOffset")
        writer.WriteValue(position.RawAbsoluteEncoderOffsetValue)
        writer.WriteEndElement()

        position.IsDirty = False
    End Sub

    ''' <summary>
    ''' Fills the motor's existing Position in place and returns it.
    ''' </summary>
    Public Function Load(ByVal e As XElement, ByVal m As Motor) As Position Implements IPositionDataMapper.Load
        _motor = m
        Return CType(Create(e), Position)
    End Function

    Private Function Create(ByVal e As XElement, Optional ByVal owner As Object = Nothing) As Object Implements IDataMapper.Create
        Dim position = _motor.Position

        XMLHelper.ParseDouble(position.Scale, e.Elements("positionScale").Value)
        XMLHelper.ParseEnum(position.Units, e.Elements("positionUnits").Value)
        XMLHelper.ParseDouble(position.MaxForward, e.Elements("maxFwdPosition").Value)
        XMLHelper.ParseDouble(position.MinReverse, e.Elements("minRevPosition").Value)
        XMLHelper.ParseBoolean(position.AbortOnPositionError, e.Elements("abortPosError").Value)
        XMLHelper.ParseDouble(position.MaxError, e.Elements("maxPositionError").Value)
        XMLHelper.ParseDouble(position.Tolerance, e.Elements("targetTolerance").Value)
        XMLHelper.ParseDouble(position.LagTime, e.Elements("positionLagTime").Value)

        Dim isAbsoluteEncoder As Boolean
        XMLHelper.ParseBoolean(isAbsoluteEncoder, e.Elements("isAbsoluteEncoder").Value)
        Dim absoluteEncoderOffset As Integer
        XMLHelper.ParseInteger(absoluteEncoderOffset, e.Elements("absoluteEncoderOffset").Value)
        position.LoadForPersistence(isAbsoluteEncoder, absoluteEncoderOffset)

        position.IsDirty = False
        Return position
    End Function

End Class
End Namespace
