Imports System.Xml
Imports System.Xml.Linq

Namespace Persistence.Common
''' <summary>
''' Maps a motor's PIDTuning to the gain elements of the motor element. The element names are the
''' ones MotorDataMapper writes, so either mapper reads what the other wrote.
''' </summary>
Public Class PidTuningDataMapper
    Implements IPidTuningDataMapper

    ''' <summary>
    ''' Set only by Load. Create fills _motor.PidTuning, so it must run after Load.
    ''' </summary>
    Private _motor As Motor

    ''' <summary>
    ''' Writes child elements into the element the caller has open.
    ''' </summary>
    Public Sub Save(ByVal writer As XmlWriter, ByVal item As Object) Implements IDataMapper.Save
        Dim tuning As PIDTuning = CType(item, PIDTuning)

        writer.WriteStartElement("pGain")
        writer.WriteValue(tuning.PGain)
        writer.WriteEndElement()

        writer.WriteStartElement("dGain")
        writer.WriteValue(tuning.DGain)
        writer.WriteEndElement()

        writer.WriteStartElement("dSampling")
        writer.WriteValue(tuning.DSampling)
        writer.WriteEndElement()

        writer.WriteStartElement("iGain")
        writer.WriteValue(tuning.IGain)
        writer.WriteEndElement()

        writer.WriteStartElement("iLimit")
        writer.WriteValue(tuning.ILimit)
        writer.WriteEndElement()

        tuning.IsDirty = False
    End Sub

    ''' <summary>
    ''' Fills the motor's existing PIDTuning in place and returns it.
    ''' </summary>
    Public Function Load(ByVal e As XElement, ByVal m As Motor) As PIDTuning Implements IPidTuningDataMapper.Load
        _motor = m
        Return CType(Create(e), PIDTuning)
    End Function

    Private Function Create(ByVal e As XElement, Optional ByVal owner As Object = Nothing) As Object Implements IDataMapper.Create
        Dim tuning = _motor.PidTuning

        XMLHelper.ParseInteger(tuning.PGain, e.Elements("pGain").Value)
        XMLHelper.ParseInteger(tuning.DGain, e.Elements("dGain").Value)
        XMLHelper.ParseInteger(tuning.DSampling, e.Elements("dSampling").Value)
        XMLHelper.ParseInteger(tuning.IGain, e.Elements("iGain").Value)
        XMLHelper.ParseInteger(tuning.ILimit, e.Elements("iLimit").Value)

        tuning.IsDirty = False
        Return tuning
    End Function

End Class
End Namespace
