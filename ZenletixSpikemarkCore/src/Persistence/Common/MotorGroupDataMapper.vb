' Writes a MotorGroup to XML as flat child elements and builds a new one from that XML. Each child
' motor is handed to MotorMapper and each spike to SpikeDataMapper. Save emits the group settings,
' then a gmotors container of gmotor elements, then bare gspike elements. Create finds values by
' element name, so their order in the file does not matter to it, but the ID and lock flag must be
' read first to construct the group. Group settings are parsed before motors load, because each
' motor copies the group's child-motion flag. Dirty flags on the group and its motors are cleared
' only after all loading is done.
Imports System.Text.Json
Imports System.Xml.Serialization
Imports Zenletix.SpikemarkCore.Spikes

Namespace Persistence.Common

    Public Class MotorGroupDataMapper
        Implements IMotorGroupDataMapper

#Region "Fields"

        ''' <summary>
        ''' Has no default value, so it must be assigned before Save gets a group that has motors,
        ''' or before Create gets XML with gmotor elements; both call through it only in those
        ''' cases.
        ''' </summary>
        Private _MotorMapper As IMotorDataMapper

        ''' <summary>
        ''' Backing store for SpikeDataMapper; it stays Nothing until the property is first read or
        ''' set.
        ''' </summary>
        Private _spikeMapper As ISpikeDataMapper

#End Region

        Public Sub New()

        End Sub

#Region "Properties"

        Public Property MotorMapper As IMotorDataMapper Implements IMotorGroupDataMapper.MotorMapper
            Get
                Return _MotorMapper
            End Get
            Set(value As IMotorDataMapper)
                _MotorMapper = value
            End Set
        End Property

        Public Property SpikeDataMapper() As ISpikeDataMapper Implements IMotorGroupDataMapper.SpikeDataMapper
            Get
                ' Creates and caches a default SpikeDataMapper on the first read; assigning
                ' Nothing makes the next read create a fresh one.
                If _spikeMapper IsNot Nothing Then Return _spikeMapper
                _spikeMapper = New SpikeDataMapper
                Return _spikeMapper
            End Get
            Set(value As ISpikeDataMapper)
                _spikeMapper = value
            End Set
        End Property
#End Region


#Region "Methods"

        Public Sub Save(ByVal writer As System.Xml.XmlWriter, ByVal item As Object) Implements IDataMapper.Save
            ' CType throws InvalidCastException if item is not a MotorGroup.
            Dim group As MotorGroup = CType(item, MotorGroup)


            ' Write the name of the group
            writer.WriteStartElement("name")
            writer.WriteValue(group.Name)
            writer.WriteEndElement()

            ' Write the ID of the group
            writer.WriteStartElement("id")
            ' The GUID is written as text and read back with ParseGUID in Create.
            writer.WriteValue(group.ID.ToString())
            writer.WriteEndElement()

            ' Write the IP address
            writer.WriteStartElement("ipAddress")
            writer.WriteValue(group.Connection.Address)
            writer.WriteEndElement()

            ' Write the auto connect or not
            writer.WriteStartElement("autoRepair")
            writer.WriteValue(group.Connection.IsAutoReconnect)
            writer.WriteEndElement()

            ' Write the times out
            writer.WriteStartElement("slowTimeout")
            writer.WriteValue(group.SlowWatchDogTimeout)
            writer.WriteEndElement()
            writer.WriteStartElement("fastTimeout")
            writer.WriteValue(group.FastWatchDogTimeout)
            writer.WriteEndElement()

            writer.WriteStartElement("killTime")
            writer.WriteValue(group.SwitchboardKillTime)
            writer.WriteEndElement()

            ' Write whether the child motors may move on their own
            writer.WriteStartElement("allowChildrenToMove")
            writer.WriteValue(group.AllowIndependantGroupChildMotion)
            writer.WriteEndElement()

            ' Write Fwd and Rev labels
            writer.WriteStartElement("fwdLabel")
            writer.WriteValue(group.FwdLabel)
            writer.WriteEndElement()
            writer.WriteStartElement("revLabel")
            writer.WriteValue(group.RevLabel)
            writer.WriteEndElement()

            'write speed properties
            writer.WriteStartElement("defaultSpeed")
            ' Create reads the speed values back with ParseDouble, except the two jogging
            ' percentages, which use ParseInteger.
            writer.WriteValue(group.Speed.DefaultValue)
            writer.WriteEndElement()

            writer.WriteStartElement("defaultAccel")
            writer.WriteValue(group.Speed.DefaultAccel)
            writer.WriteEndElement()

            writer.WriteStartElement("defaultDecel")
            writer.WriteValue(group.Speed.DefaultDecel)
            writer.WriteEndElement()

            writer.WriteStartElement("maxSpeed")
            writer.WriteValue(group.Speed.Max)
            writer.WriteEndElement()

            writer.WriteStartElement("maxJoggingPercentage")
            writer.WriteValue(group.Speed.MaxJoggingPercentage)
            writer.WriteEndElement()

            writer.WriteStartElement("minJoggingPercentage")
            writer.WriteValue(group.Speed.MinJoggingPercentage)
            writer.WriteEndElement()

            'Write position properties
            writer.WriteStartElement("maxForwardPosition")
            writer.WriteValue(group.Position.MaxForward)
            writer.WriteEndElement()

            writer.WriteStartElement("minReversePosition")
            writer.WriteValue(group.Position.MinReverse)
            writer.WriteEndElement()

            writer.WriteStartElement("targetTolerance")
            writer.WriteValue(group.Position.Tolerance)
            writer.WriteEndElement()

            'write in the motor list

            writer.WriteStartElement("gmotors")
            ' Each motor gets its own gmotor element, and MotorMapper writes the motor's content
            ' inside it; Create finds these by searching the descendants of gmotors.
            For Each motor In group.Motors
                writer.WriteStartElement("gmotor")
                MotorMapper.Save(writer, motor)
                writer.WriteEndElement()
            Next
            writer.WriteEndElement()

            ' Write if it's locked or not
            writer.WriteStartElement("isLocked")
            writer.WriteValue(group.IsLocked)
            writer.WriteEndElement()

            writer.WriteStartElement("axisTyp")
            ' The axis type is stored as its integer value and read back with ParseEnum.
            writer.WriteValue(CInt(group.AxisType))
            writer.WriteEndElement()

            ' Write the spikes

            For Each spk In group.Spikes.ToList
                ' The loop runs over a ToList copy of Spikes. Each spike gets a gspike element
                ' with no enclosing container, and Create collects these with
                ' Descendants("gspike").
                writer.WriteStartElement("gspike")
                SpikeDataMapper.Save(writer, spk)
                writer.WriteEndElement()
            Next

            ' Only the group and its connection are marked clean here; this method itself resets
            ' no motor or spike dirty flags.
            group.Connection.IsDirty = False
            group.IsDirty = False
        End Sub

        ''' <summary>
        ''' IDataMapper.Create is implemented by a private method, so outside code reaches it only
        ''' through the interface or through this wrapper, which casts the result to MotorGroup.
        ''' </summary>
        Shadows Function Load(ByVal e As System.Xml.Linq.XElement) As MotorGroup Implements IMotorGroupDataMapper.Load
            Return CType(Create(e), MotorGroup)
        End Function

        Private Function Create(ByVal e As System.Xml.Linq.XElement, Optional owner As Object = Nothing) As Object Implements IDataMapper.Create
            ' Load the ID
            Dim idTemp As Guid = Nothing
            XMLHelper.ParseGUID(idTemp, e.Elements("id").Value)

            ' The lock flag is parsed alongside the ID, before anything else, because the
            ' MotorGroup constructor takes both.
            Dim isLocked As Boolean = Nothing
            XMLHelper.ParseBoolean(isLocked, e.Elements("isLocked").Value)

            Dim group As New MotorGroup(idTemp, isLocked)

            ' Load the name, timeouts and child motion
            XMLHelper.ParseString(group.Name, e.Elements("name").Value)

            ' Load the IP address and the auto connect setting
            XMLHelper.ParseString(group.Connection.Address, e.Elements("ipAddress").Value)
            XMLHelper.ParseBoolean(group.Connection.IsAutoReconnect, e.Elements("autoRepair").Value)
            XMLHelper.ParseInteger(group.FastWatchDogTimeout, e.Elements("fastTimeout").Value)
            XMLHelper.ParseInteger(group.SlowWatchDogTimeout, e.Elements("slowTimeout").Value)
            XMLHelper.ParseInteger(group.SwitchboardKillTime, e.Elements("killTime").Value)
            ' This flag must be parsed before the motor loop below, which copies it into each
            ' motor's AllowedToJog.
            XMLHelper.ParseBoolean(group.AllowIndependantGroupChildMotion, e.Elements("allowChildrenToMove").Value)

            ' Load the labels
            XMLHelper.ParseString(group.FwdLabel, e.Elements("fwdLabel").Value)
            XMLHelper.ParseString(group.RevLabel, e.Elements("revLabel").Value)

            'load speed properties
            XMLHelper.ParseDouble(group.Speed.Max, e.Elements("maxSpeed").Value)
            XMLHelper.ParseDouble(group.Speed.DefaultValue, e.Elements("defaultSpeed").Value)
            XMLHelper.ParseDouble(group.Speed.DefaultAccel, e.Elements("defaultAccel").Value)
            XMLHelper.ParseDouble(group.Speed.DefaultDecel, e.Elements("defaultDecel").Value)
            XMLHelper.ParseInteger(group.Speed.MaxJoggingPercentage, e.Elements("maxJoggingPercentage").Value)
            XMLHelper.ParseInteger(group.Speed.MinJoggingPercentage, e.Elements("minJoggingPercentage").Value)

            'load position properties
            XMLHelper.ParseDouble(group.Position.MaxForward, e.Elements("maxForwardPosition").Value)
            XMLHelper.ParseDouble(group.Position.MinReverse, e.Elements("minReversePosition").Value)
            XMLHelper.ParseDouble(group.Position.Tolerance, e.Elements("targetTolerance").Value)

            ' Reads back the integer that Save wrote for axisTyp.
            XMLHelper.ParseEnum(group.AxisType, e.Elements("axisTyp").Value)

            ' Get all of the grouped motors 

            Dim motorQuery = From el As Xml.Linq.XElement In e.Descendants("gmotors").Descendants("gmotor")

            Dim loadMotor As Motor

            For Each el As Xml.Linq.XElement In motorQuery
                'Create a new motor from a result
                loadMotor = MotorMapper.Load(el)
                ' Each loaded motor takes its simulation state from the current cue selection
                ' manager, not from the file.
                loadMotor.IsSimulating = Show.Instance.CueSelectionManager.IsSimulating

                loadMotor.AllowedToJog = group.AllowIndependantGroupChildMotion
                ' A motor rejected by MotorCanBeAdded is still loaded but is not added to the
                ' group.
                If group.MotorCanBeAdded(loadMotor) Then
                    group.Motors.Add(loadMotor)
                End If
                loadMotor.IsDirty = False
            Next

            ' Descendants searches the whole subtree of e, so gspike elements are found at any
            ' depth beneath the group element.
            Dim spikeQuery = From el As Xml.Linq.XElement In e.Descendants("gspike")

            For Each el As Xml.Linq.XElement In spikeQuery
                ' Each spike is loaded with the group's Position object and the group itself as
                ' context, then appended to Spikes.
                Dim spk As Spikes.Spike = SpikeDataMapper.Load(el, group.Position, group)
                group.Spikes.Add(spk)
            Next

            ' Clearing the flags last means the group, its connection, each motor in the group and
            ' the listed motor sub-objects all start out not dirty after the assignments above.
            group.Connection.IsDirty = False
            group.IsDirty = False

            For Each m In group.Motors
                m.IsDirty = False
                m.Connection.IsDirty = False
                m.Scenery.IsDirty = False
                m.Position.IsDirty = False
                m.PidTuning.IsDirty = False
                m.Speed.IsDirty = False
                m.LoadCell.IsDirty = False
            Next

            Return group
        End Function
#End Region

    End Class
End Namespace
