' Writes a motor drive's parameters as child elements through an XML writer and reads them back
' into the drive held by a motor. Save emits twelve elements, one per parameter, each holding its
' UserValue. Load fills the existing Drive object from the same element names rather than building
' a new one. Element names must match between Save and Create for a saved file to load. Both
' directions end by calling ParametersSaved on the drive.
Imports System.Xml
Imports System.Xml.Linq

Namespace Persistence.Common
''' <summary>
''' Saves motor drive parameters in XML
''' </summary>
Public Class DriveDataMapper
    Implements IDriveDataMapper

    ''' <summary>
    ''' Set by Load and read by Create to find which drive to fill, so Create depends on Load having
    ''' set it first.
    ''' </summary>
    Private _motor As Motor

    Sub New()

    End Sub

    Public Sub Save(ByVal writer As System.Xml.XmlWriter, ByVal item As Object) Implements IDataMapper.Save
        ' item is converted to Drive implicitly, which throws InvalidCastException if it is not a
        ' Drive. No enclosing element is written, so the parameters land inside whatever element
        ' the writer currently has open.
        Dim drive As Drive = item
        writer.WriteStartElement("ratedMotorCurrent")
        writer.WriteValue(drive.Current.UserValue)
        writer.WriteEndElement()

        writer.WriteStartElement("ratedMotorVoltage")
        writer.WriteValue(drive.Voltage.UserValue)
        writer.WriteEndElement()

        writer.WriteStartElement("motorCapacity")
        writer.WriteValue(drive.Capacity.UserValue)
        writer.WriteEndElement()

        writer.WriteStartElement("numMotorPoles")
        writer.WriteValue(drive.Poles.UserValue)
        writer.WriteEndElement()

        writer.WriteStartElement("baseHz")
        writer.WriteValue(drive.BaseFrequency.UserValue)
        writer.WriteEndElement()

        writer.WriteStartElement("ratedHz")
        writer.WriteValue(drive.MotorFrequency.UserValue)
        writer.WriteEndElement()

        ' terminal2 holds GainFrequency, while gainterminal2 below holds C4; Create reads each
        ' back from the same name.
        writer.WriteStartElement("terminal2")
        writer.WriteValue(drive.GainFrequency.UserValue)
        writer.WriteEndElement()


        writer.WriteStartElement("encoderPPR")
        writer.WriteValue(drive.EncoderResolution.UserValue)
        writer.WriteEndElement()

        writer.WriteStartElement("overspeed")
        writer.WriteValue(drive.OverspeedDetection.UserValue)
        writer.WriteEndElement()

        writer.WriteStartElement("gainterminal2")
        writer.WriteValue(drive.C4.UserValue)
        writer.WriteEndElement()

        writer.WriteStartElement("brakereleasecurrent")
        writer.WriteValue(drive.BrakeReleaseCurrent.UserValue)
        writer.WriteEndElement()

        writer.WriteStartElement("controlMethod")
        writer.WriteValue(drive.ControlMethod.UserValue)
        writer.WriteEndElement()

        drive.ParametersSaved()
    End Sub

    Public Function Load(ByVal e As System.Xml.Linq.XElement, ByVal m As Motor) As Drive Implements IDriveDataMapper.Load
        ' The motor is stored before Create is called, because Create takes no motor of its own;
        ' the owner argument goes unused.
        _motor = m
        Return Create(e, Nothing)
    End Function

    Private Function Create(e As XElement, Optional owner As Object = Nothing) As Object Implements IDataMapper.Create
        ' The motor's existing Drive is filled in place, and that same object is returned.
        Dim drive = _motor.Drive

        Dim current = drive.Current
        ' Each parameter follows the same steps: take its current UserValue, pass it with the
        ' element text to XMLHelper.ParseString, then assign the local back to UserValue.
        ' Elements(...).Value gives the text of the first matching child, or Nothing when there is
        ' none.
        Dim vCurrent = current.UserValue
        Zenletix.SpikemarkCore.XMLHelper.ParseString(vCurrent, e.Elements("ratedMotorCurrent").Value)
        current.UserValue = vCurrent

        Dim voltage = drive.Voltage
        Dim vVoltage = voltage.UserValue
        Zenletix.SpikemarkCore.XMLHelper.ParseString(vVoltage, e.Elements("ratedMotorVoltage").Value)
        voltage.UserValue = vVoltage

        Dim capacity = drive.Capacity
        Dim vCapacity = capacity.UserValue
        Zenletix.SpikemarkCore.XMLHelper.ParseString(vCapacity, e.Elements("motorCapacity").Value)
        capacity.UserValue = vCapacity

        Dim numpoles = drive.Poles
        Dim vNumpoles = numpoles.UserValue
        Zenletix.SpikemarkCore.XMLHelper.ParseString(vNumpoles, e.Elements("numMotorPoles").Value)
        numpoles.UserValue = vNumpoles

        Dim basehz = drive.BaseFrequency
        Dim vBaseHz = basehz.UserValue
        Zenletix.SpikemarkCore.XMLHelper.ParseString(vBaseHz, e.Elements("baseHz").Value)
        basehz.UserValue = vBaseHz

        Dim ratedhz = drive.MotorFrequency
        Dim vRatedhz = ratedhz.UserValue
        Zenletix.SpikemarkCore.XMLHelper.ParseString(vRatedhz, e.Elements("ratedHz").Value)
        ratedhz.UserValue = vRatedhz

        Dim gainfreq = drive.GainFrequency
        Dim vGainFreq = gainfreq.UserValue
        Zenletix.SpikemarkCore.XMLHelper.ParseString(vGainFreq, e.Elements("terminal2").Value)
        gainfreq.UserValue = vGainFreq

        Dim encoderppr = drive.EncoderResolution
        Dim vEncoderPPR = encoderppr.UserValue
        Zenletix.SpikemarkCore.XMLHelper.ParseString(vEncoderPPR, e.Elements("encoderPPR").Value)
        encoderppr.UserValue = vEncoderPPR

        Dim overspeed = drive.OverspeedDetection
        Dim vOverSpeed = overspeed.UserValue
        Zenletix.SpikemarkCore.XMLHelper.ParseString(vOverSpeed, e.Elements("overspeed").Value)
        overspeed.UserValue = vOverSpeed

        Dim gainterminal2 = drive.C4
        Dim vGainTerminal2 = gainterminal2.UserValue
        Zenletix.SpikemarkCore.XMLHelper.ParseString(vGainTerminal2, e.Elements("gainterminal2").Value)
        gainterminal2.UserValue = vGainTerminal2

        Dim brakereleasecurrent = drive.BrakeReleaseCurrent
        Dim vBrakereleasecurrent = brakereleasecurrent.UserValue
        Zenletix.SpikemarkCore.XMLHelper.ParseString(vBrakereleasecurrent, e.Elements("brakereleasecurrent").Value)
        brakereleasecurrent.UserValue = vBrakereleasecurrent

        Dim controlmethod = drive.ControlMethod
        Dim vControlMethod = controlmethod.UserValue
        Zenletix.SpikemarkCore.XMLHelper.ParseString(vControlMethod, e.Elements("controlMethod").Value)
        controlmethod.UserValue = vControlMethod

        ' Same closing call as in Save, made after all twelve values are assigned.
        drive.ParametersSaved()
        Return drive
    End Function
End Class
End Namespace
