Imports System.Xml
Imports System.Xml.Linq

Namespace Persistence.Common
''' <summary>
''' Maps a motor's Speed to the speed elements of the motor element. The element names are the ones
''' MotorDataMapper writes, so either mapper reads what the other wrote.
''' </summary>
Public Class SpeedDataMapper
    Implements ISpeedDataMapper

    ''' <summary>
    ''' Set only by Load. Create fills _motor.Speed, so it must run after Load.
    ''' </summary>
    Private _motor As Motor

    ''' <summary>
    ''' Writes child elements into the element the caller has open.
    ''' </summary>
    Public Sub Save(ByVal writer As XmlWriter, ByVal item As Object) Implements IDataMapper.Save
        Dim speed As Speed = CType(item, Speed)

        writer.WriteStartElement("maxSpeed")
        writer.WriteValue(speed.Max)
        writer.WriteEndElement()

        writer.WriteStartElement("defaultSpeed")
        writer.WriteValue(speed.DefaultValue)
        writer.WriteEndElement()

        writer.WriteStartElement("defaultAccel")
        writer.WriteValue(speed.DefaultAccel)
        writer.WriteEndElement()

        writer.WriteStartElement("defaultDecel")
        writer.WriteValue(speed.DefaultDecel)
        writer.WriteEndElement()

        writer.WriteStartElement("maxJoggingPercentage")
        writer.WriteValue(speed.MaxJoggingPercentage)
        writer.WriteEndElement()

        writer.WriteStartElement("minJoggingPercentage")
        writer.WriteValue(speed.MinJoggingPercentage)
        writer.WriteEndElement()

        writer.WriteStartElement("forwardSLZSpeed")
        writer.WriteValue(speed.ForwardSLZSpeed)
        writer.WriteEndElement()

        writer.WriteStartElement("forwardSLZPosition")
        writer.WriteValue(speed.ForwardSLZPosition)
        writer.WriteEndElement()

        writer.WriteStartElement("reverseSLZSpeed")
        writer.WriteValue(speed.ReverseSLZSpeed)
        writer.WriteEndElement()

        writer.WriteStartElement("reverseSLZPosition")
        writer.WriteValue(speed.ReverseSLZPosition)
        writer.WriteEndElement()

        speed.IsDirty = False
    End Sub

    ''' <summary>
    ''' Fills the motor's existing Speed in place and returns it.
    ''' </summary>
    Public Function Load(ByVal e As XElement, ByVal m As Motor) As Speed Implements ISpeedDataMapper.Load
        _motor = m
        Return CType(Create(e), Speed)
    End Function

    Private Function Create(ByVal e As XElement, Optional ByVal owner As Object = Nothing) As Object Implements IDataMapper.Create
        Dim speed = _motor.Speed

        XMLHelper.ParseDouble(speed.Max, e.Elements("maxSpeed").Value)
        XMLHelper.ParseDouble(speed.DefaultValue, e.Elements("defaultSpeed").Value)
        XMLHelper.ParseDouble(speed.DefaultAccel, e.Elements("defaultAccel").Value)
        ' As in MotorDataMapper: files from before defaultDecel decelerate as they accelerate.
        If String.IsNullOrEmpty(e.Elements("defaultDecel").Value) Then
            speed.DefaultDecel = speed.DefaultAccel
        Else
            XMLHelper.ParseDouble(speed.DefaultDecel, e.Elements("defaultDecel").Value)
        End If
        XMLHelper.ParseInteger(speed.MaxJoggingPercentage, e.Elements("maxJoggingPercentage").Value)
        XMLHelper.ParseInteger(speed.MinJoggingPercentage, e.Elements("minJoggingPercentage").Value)
        XMLHelper.ParseDouble(speed.ForwardSLZSpeed, e.Elements("forwardSLZSpeed").Value)
        XMLHelper.ParseDouble(speed.ForwardSLZPosition, e.Elements("forwardSLZPosition").Value)
        XMLHelper.ParseDouble(speed.ReverseSLZSpeed, e.Elements("reverseSLZSpeed").Value)
        XMLHelper.ParseDouble(speed.ReverseSLZPosition, e.Elements("reverseSLZPosition").Value)

        speed.IsDirty = False
        Return speed
    End Function

End Class
End Namespace
