' Writes a Motor's configuration as a flat run of named XML child elements, and builds a new Motor
' from such an element. Save reads values from the motor and its Connection, ConnectionPoller,
' Position, Speed, PidTuning, Scenery and LoadCell parts. It wraps each spike and the drive in
' their own elements for the spike and drive sub-mappers, and lets an assigned scenery sub-mapper
' write the scenery fields in place of the inline wagon and track elements. Load hands off to
' Create, which looks up every value by element name and fills the motor's parts. Create supplies
' fallbacks for tags that are missing or empty, then loads spikes and the drive through the same
' sub-mappers. Both directions end by clearing the IsDirty flags on the motor and six of its
' parts.
Namespace Persistence.Common
Public Class MotorDataMapper
    Implements IMotorDataMapper
    ''' <summary>
    ''' Backing fields for the sub-mapper properties below; each stays Nothing until a caller
    ''' assigns it, and this class never assigns any of them itself.
    ''' </summary>
    Private _SceneryMapper As ISceneryDataMapper
    Private _PositionMapper As IPositionDataMapper
    Private _SpeedMapper As ISpeedDataMapper
    Private _PidTuningMapper As IPidTuningDataMapper
    Private _DriveMapper As IDriveDataMapper
    Private _SpikeMapper As ISpikeDataMapper
    Private _ConnectionMapper As IConnectionDataMapper
    Private _LoadCellMapper As ILoadCellDataMapper

#Region "Sub mappers"
    ''' <summary>
    '''   Gets or sets an optional mapper to use for the <see cref="Scenery"/> object.
    '''   If no mapper is defined, the Motor mapper will handle those properties directly.
    ''' </summary>
    Public Property SceneryMapper As ISceneryDataMapper Implements IMotorDataMapper.SceneryMapper
        Get
            ' Save and Create test this mapper for Nothing. When it is set, it writes and reads
            ' the scenery; when it is not, the wagon and track values are stored as plain elements
            ' of the motor.
            Return _SceneryMapper
        End Get
        Set(value As ISceneryDataMapper)
            _SceneryMapper = value
        End Set
    End Property

    ''' <summary>
    '''   Gets or sets an optional mapper to use for the <see cref="Position"/> object.
    '''   If no mapper is defined, the Motor mapper will handle those properties directly.
    ''' </summary>
    Public Property PositionMapper As IPositionDataMapper Implements IMotorDataMapper.PositionMapper
        Get
            Return _PositionMapper
        End Get
        Set(value As IPositionDataMapper)
            _PositionMapper = value
        End Set
    End Property

    ''' <summary>
    '''   Gets or sets an optional mapper to use for the <see cref="Speed"/> object.
    '''   If no mapper is defined, the Motor mapper will handle those properties directly.
    ''' </summary>
    Public Property SpeedMapper As ISpeedDataMapper Implements IMotorDataMapper.SpeedMapper
        Get
            Return _SpeedMapper
        End Get
        Set(value As ISpeedDataMapper)
            _SpeedMapper = value
        End Set
    End Property

    ''' <summary>
    '''   Gets or sets an optional mapper to use for the <see cref="PidTuning"/> object.
    '''   If no mapper is defined, the Motor mapper will handle those properties directly.
    ''' </summary>
    Public Property PidTuningMapper As IPidTuningDataMapper Implements IMotorDataMapper.PidTuningMapper
        Get
            Return _PidTuningMapper
        End Get
        Set(value As IPidTuningDataMapper)
            _PidTuningMapper = value
        End Set
    End Property

    ''' <summary>
    '''   Gets or sets an optional mapper to use for the <see cref="Drive"/> object.
    '''   If no mapper is defined, the Motor mapper will handle those properties directly.
    ''' </summary>
    Public Property DriveMapper As IDriveDataMapper Implements IMotorDataMapper.DriveMapper
        Get
            ' Save calls DriveMapper without a Nothing check, and so does Create whenever a drive
            ' element exists, so it has to be assigned before those run.
            Return _DriveMapper
        End Get
        Set(value As IDriveDataMapper)
            _DriveMapper = value
        End Set
    End Property

    ''' <summary>
    '''   Gets or sets an optional mapper to use for the <see cref="Spikes"/> object.
    '''   If no mapper is defined, the Motor mapper will handle those properties directly.
    ''' </summary>
    Public Property SpikeMapper As ISpikeDataMapper Implements IMotorDataMapper.SpikeMapper
        Get
            ' SpikeMapper is called without a Nothing check for every spike, so it has to be
            ' assigned before saving a motor that has spikes or loading an element that holds
            ' spike elements.
            Return _SpikeMapper
        End Get
        Set(value As ISpikeDataMapper)
            _SpikeMapper = value
        End Set
    End Property

    ''' <summary>
    '''   Gets or sets an optional mapper to use for the <see cref="Connection"/> object.
    '''   If no mapper is defined, the Motor mapper will handle those properties directly.
    ''' </summary>
    Public Property ConnectionMapper As IConnectionDataMapper Implements IMotorDataMapper.ConnectionMapper
        Get
            Return _ConnectionMapper
        End Get
        Set(value As IConnectionDataMapper)
            _ConnectionMapper = value
        End Set
    End Property
    ''' <summary>
    '''   Gets or sets an optional mapper to use for the <see cref="LoadCell"/> object.
    '''   If no mapper is defined, the Motor mapper will handle those properties directly.
    ''' </summary>
    Public Property LoadCellMapper As ILoadCellDataMapper Implements IMotorDataMapper.LoadCellMapper
        Get
            Return _LoadCellMapper
        End Get
        Set(value As ILoadCellDataMapper)
            _LoadCellMapper = value
        End Set
    End Property
#End Region

    ''' <summary>
    ''' Writes only child elements into whatever element is currently open on the writer; the
    ''' enclosing element is left to the caller. The CType throws InvalidCastException when item is
    ''' not a Motor. Create looks up each value by name, so the order written here need not match
    ''' the order Create reads in, but every element name must stay identical to the one Create asks
    ''' for.
    ''' </summary>
    Public Overridable Sub Save(writer As Xml.XmlWriter, item As Object) Implements IDataMapper.Save
        Dim m As Motor = CType(item, Motor)

        writer.WriteStartElement("name")
        writer.WriteValue(m.Name)
        writer.WriteEndElement()

        writer.WriteStartElement("id")
        ' The Guid is written in its string form, which Create parses back through ParseGUID
        ' before constructing the motor with it.
        writer.WriteValue(m.ID.ToString)
        writer.WriteEndElement()

        writer.WriteStartElement("ipAddress")
        writer.WriteValue(m.Connection.Address)
        writer.WriteEndElement()

        writer.WriteStartElement("pollingInterval")
        writer.WriteValue(m.ConnectionPoller.PollingInterval)
        writer.WriteEndElement()

        writer.WriteStartElement("autoRepair")
        writer.WriteValue(m.Connection.IsAutoReconnect)
        writer.WriteEndElement()

        writer.WriteStartElement("positionScale")
        writer.WriteValue(m.Position.Scale)
        writer.WriteEndElement()

        writer.WriteStartElement("positionUnits")
        ' This enum and those written for wagonStyle, resetMethod, ldUnits and axisTyp are stored
        ' as their integer values, so renumbering any of those enums changes what existing saved
        ' values mean.
        writer.WriteValue(CType(m.Position.Units, Integer))
        writer.WriteEndElement()

        writer.WriteStartElement("maxSpeed")
        writer.WriteValue(m.Speed.Max)
        writer.WriteEndElement()

        writer.WriteStartElement("defaultSpeed")
        writer.WriteValue(m.Speed.DefaultValue)
        writer.WriteEndElement()

        writer.WriteStartElement("defaultAccel")
        writer.WriteValue(m.Speed.DefaultAccel)
        writer.WriteEndElement()

        writer.WriteStartElement("defaultDecel")
        writer.WriteValue(m.Speed.DefaultDecel)
        writer.WriteEndElement()

        ' The two jogging percentages are read back in Create with ParseInteger, while the other
        ' Speed values go through ParseDouble.
        writer.WriteStartElement("maxJoggingPercentage")
        writer.WriteValue(m.Speed.MaxJoggingPercentage)
        writer.WriteEndElement()
        writer.WriteStartElement("minJoggingPercentage")
        writer.WriteValue(m.Speed.MinJoggingPercentage)
        writer.WriteEndElement()

        writer.WriteStartElement("forwardSLZSpeed")
        writer.WriteValue(m.Speed.ForwardSLZSpeed)
        writer.WriteEndElement()

        writer.WriteStartElement("forwardSLZPosition")
        writer.WriteValue(m.Speed.ForwardSLZPosition)
        writer.WriteEndElement()

        writer.WriteStartElement("reverseSLZSpeed")
        writer.WriteValue(m.Speed.ReverseSLZSpeed)
        writer.WriteEndElement()

        writer.WriteStartElement("reverseSLZPosition")
        writer.WriteValue(m.Speed.ReverseSLZPosition)
        writer.WriteEndElement()

        writer.WriteStartElement("maxFwdPosition")
        writer.WriteValue(m.Position.MaxForward)
        writer.WriteEndElement()

        writer.WriteStartElement("minRevPosition")
        writer.WriteValue(m.Position.MinReverse)
        writer.WriteEndElement()

        writer.WriteStartElement("fwdLabel")
        writer.WriteValue(m.FwdLabel)
        writer.WriteEndElement()

        writer.WriteStartElement("revLabel")
        writer.WriteValue(m.RevLabel)
        writer.WriteEndElement()

        writer.WriteStartElement("pGain")
        writer.WriteValue(m.PidTuning.PGain)
        writer.WriteEndElement()

        writer.WriteStartElement("dGain")
        writer.WriteValue(m.PidTuning.DGain)
        writer.WriteEndElement()

        writer.WriteStartElement("dSampling")
        writer.WriteValue(m.PidTuning.DSampling)
        writer.WriteEndElement()

        writer.WriteStartElement("iGain")
        writer.WriteValue(m.PidTuning.IGain)
        writer.WriteEndElement()

        writer.WriteStartElement("iLimit")
        writer.WriteValue(m.PidTuning.ILimit)
        writer.WriteEndElement()

        writer.WriteStartElement("strictTimingMode")
        writer.WriteValue(m.StrictTimingMode)
        writer.WriteEndElement()

        writer.WriteStartElement("abortPosError")
        writer.WriteValue(m.Position.AbortOnPositionError)
        writer.WriteEndElement()

        writer.WriteStartElement("maxPositionError")
        writer.WriteValue(m.Position.MaxError)
        writer.WriteEndElement()

        writer.WriteStartElement("targetTolerance")
        writer.WriteValue(m.Position.Tolerance)
        writer.WriteEndElement()

        writer.WriteStartElement("positionLagTime")
        writer.WriteValue(m.Position.LagTime)
        writer.WriteEndElement()

        writer.WriteStartElement("isAbsoluteEncoder")
        writer.WriteValue(m.Position.IsAbsoluteEncoder)
        writer.WriteEndElement()

        writer.WriteStartElement("absoluteEncoderOffset")
        ' The raw offset value is stored; Create hands it back together with isAbsoluteEncoder in
        ' a single Position.LoadForPersistence call.
        writer.WriteValue(m.Position.RawAbsoluteEncoderOffsetValue)
        writer.WriteEndElement()

        ' Each spike gets its own spike element whose content the spike mapper writes, iterating
        ' over the list that ToList builds from the motor's spikes. With no spikes nothing is
        ' written here, and Create then adds none.
        For Each spk As Spikes.Spike In m.Spikes.ToList
            writer.WriteStartElement("spike")
            SpikeMapper.Save(writer, spk)
            writer.WriteEndElement()
        Next

        writer.WriteStartElement("drive")
        ' The drive is written as one drive element; Create loads only the first drive element it
        ' finds below the motor element.
        DriveMapper.Save(writer, m.Drive)
        writer.WriteEndElement()

        ' An assigned scenery mapper writes straight into the open motor element with no wrapper.
        ' This matches Create, which passes the whole motor element to SceneryMapper.Load.
        If SceneryMapper IsNot Nothing Then
            SceneryMapper.Save(writer, m.Scenery)
        Else
            writer.WriteStartElement("wagonStyle")
            writer.WriteValue(CType(m.Scenery.WagonStyle, Integer))
            writer.WriteEndElement()

            writer.WriteStartElement("wagonSizeX")
            writer.WriteValue(m.Scenery.WagonSizeX)
            writer.WriteEndElement()

            writer.WriteStartElement("wagonSizeY")
            writer.WriteValue(m.Scenery.WagonSizeY)
            writer.WriteEndElement()

            writer.WriteStartElement("wagonSizeZ")
            writer.WriteValue(m.Scenery.WagonSizeZ)
            writer.WriteEndElement()

            writer.WriteStartElement("wagonOriginX")
            writer.WriteValue(m.Scenery.WagonOriginX)
            writer.WriteEndElement()

            writer.WriteStartElement("wagonOriginY")
            writer.WriteValue(m.Scenery.WagonOriginY)
            writer.WriteEndElement()

            writer.WriteStartElement("wagonOriginZ")
            writer.WriteValue(m.Scenery.WagonOriginZ)
            writer.WriteEndElement()

            writer.WriteStartElement("wagonOrientationX")
            writer.WriteValue(m.Scenery.WagonOrientationX)
            writer.WriteEndElement()

            writer.WriteStartElement("wagonOrientationY")
            writer.WriteValue(m.Scenery.WagonOrientationY)
            writer.WriteEndElement()

            writer.WriteStartElement("wagonOrientationZ")
            writer.WriteValue(m.Scenery.WagonOrientationZ)
            writer.WriteEndElement()

            ' wagonRotationClockwise is also the fallback source for IsClockwiseRotation in
            ' Create, but it is written only on this branch.
            writer.WriteStartElement("wagonRotationClockwise")
            writer.WriteValue(m.Scenery.WagonRotationClockwise)
            writer.WriteEndElement()

            writer.WriteStartElement("trackOrientationX")
            writer.WriteValue(m.Scenery.TrackOrientationX)
            writer.WriteEndElement()

            writer.WriteStartElement("trackOrientationY")
            writer.WriteValue(m.Scenery.TrackOrientationY)
            writer.WriteEndElement()

            writer.WriteStartElement("trackOrientationZ")
            writer.WriteValue(m.Scenery.TrackOrientationZ)
            writer.WriteEndElement()

            writer.WriteStartElement("sides")
            writer.WriteValue(m.Scenery.PeriaktosSides)
            writer.WriteEndElement()
        End If

        writer.WriteStartElement("active")
        writer.WriteValue(m.Active)
        writer.WriteEndElement()

        writer.WriteStartElement("resetMethod")
        writer.WriteValue(CType(m.ResetMethodEnum, Integer))
        writer.WriteEndElement()

        writer.WriteStartElement("ldScaling")
        writer.WriteValue(m.LoadCell.ScalingFactor)
        writer.WriteEndElement()

        writer.WriteStartElement("ldOffset")
        writer.WriteValue(m.LoadCell.OffsetFactor)
        writer.WriteEndElement()

        writer.WriteStartElement("ldUnderweight")
        writer.WriteValue(m.LoadCell.UnderweightThreshold)
        writer.WriteEndElement()

        writer.WriteStartElement("ldOverweight")
        writer.WriteValue(m.LoadCell.OverweightThreshold)
        writer.WriteEndElement()

        writer.WriteStartElement("ldAuxWeight")
        writer.WriteValue(m.LoadCell.AuxWeightThreshold)
        writer.WriteEndElement()

        writer.WriteStartElement("ldUnits")
        writer.WriteValue(CType(m.LoadCell.Units, Integer))
        writer.WriteEndElement()

        writer.WriteStartElement("axisTyp")
        writer.WriteValue(CType(m.AxisType, Integer))
        writer.WriteEndElement()

        writer.WriteStartElement("clockwiseRotation")
        writer.WriteValue(m.IsClockwiseRotation)
        writer.WriteEndElement()

        writer.WriteStartElement("softStopTime")
        writer.WriteValue(m.SoftStopTime)
        writer.WriteEndElement()

        ' Always written, so files produced by this Save never take the default-version branch in
        ' Create; the same holds for the defaultDecel and clockwiseRotation fallbacks.
        writer.WriteStartElement("SimulationVersion")
        writer.WriteValue(m.SimulatingHardwareVersion)
        writer.WriteEndElement()

        ' Cleared only after every element has been written, so an exception part-way through
        ' leaves these seven flags as they were.
        m.IsDirty = False
        m.Position.IsDirty = False
        m.Speed.IsDirty = False
        m.Scenery.IsDirty = False
        m.PidTuning.IsDirty = False
        m.Connection.IsDirty = False
        m.LoadCell.IsDirty = False
    End Sub

    ''' <summary>
    ''' Returns the object that Create builds, cast to Motor; Create only ever returns a Motor, so
    ''' the cast holds.
    ''' </summary>
    Public Overridable Function Load(e As Xml.Linq.XElement) As Motor Implements IMotorDataMapper.Load
        Return CType(Create(e), Motor)
    End Function


    ''' <summary>
    ''' Private, so outside code reaches it through IDataMapper.Create or through Load. Each lookup
    ''' uses e.Elements(name).Value, which in Visual Basic yields the first matching child's text,
    ''' or Nothing when that child is absent. A missing tag and an empty one therefore look the same
    ''' to the String.IsNullOrEmpty checks below.
    ''' </summary>
    Private Function Create(e As XElement, Optional owner As Object = Nothing) As Object Implements IDataMapper.Create
        Dim motorID As Guid
        ' The id is parsed first because the Motor constructor takes the Guid; every other value
        ' is then applied to that motor and the parts it holds.
        XMLHelper.ParseGUID(motorID, e.Elements("id").Value)
        Dim m As New Motor(motorID)

        With m
            ' Properties such as FwdLabel can be passed to the helpers directly because Visual
            ' Basic passes a property by reference by copying its value in and writing the result
            ' back afterwards.
            XMLHelper.ParseString(.FwdLabel, e.Elements("fwdLabel").Value)
            XMLHelper.ParseString(.RevLabel, e.Elements("revLabel").Value)
            XMLHelper.ParseBoolean(.StrictTimingMode, e.Elements("strictTimingMode").Value)
            XMLHelper.ParseBoolean(.Active, e.Elements("active").Value)
            ' The file holds the reset method as an integer code, so it passes through an Integer
            ' local seeded with the current value. CType casts the result back to
            ' DriveResetMethodEnum without a range check, so an unknown code becomes an undefined
            ' enum value.
            Dim m_reset As Integer = CInt(.ResetMethodEnum)
            XMLHelper.ParseInteger(m_reset, e.Elements("resetMethod").Value)
            .ResetMethodEnum = CType(m_reset, DriveResetMethods.DriveResetMethodEnum)


            XMLHelper.ParseString(.Name, e.Elements("name").Value)
            XMLHelper.ParseString(.Connection.Address, e.Elements("ipAddress").Value)
            ' PollingInterval passes through a String local. Its current value becomes text, the
            ' file's text replaces it, and CType turns it back into an Integer, throwing
            ' InvalidCastException if the text is not numeric. For example, a pollingInterval
            ' element of 250 ends up as the integer 250.
            Dim pollingInterval As String = .ConnectionPoller.PollingInterval
            XMLHelper.ParseString(pollingInterval, e.Elements("pollingInterval").Value)
            .ConnectionPoller.PollingInterval = CType(pollingInterval, Integer)
            ' The autoRepair element feeds Connection.IsAutoReconnect, the same property that Save
            ' writes under that name.
            XMLHelper.ParseBoolean(.Connection.IsAutoReconnect, e.Elements("autoRepair").Value)

            XMLHelper.ParseDouble(.Position.Scale, e.Elements("positionScale").Value)

            Dim m_positionUnits = .Position.Units
            XMLHelper.ParseEnum(m_positionUnits, e.Elements("positionUnits").Value)
            .Position.Units = m_positionUnits

            XMLHelper.ParseDouble(.Position.MaxForward, e.Elements("maxFwdPosition").Value)
            XMLHelper.ParseDouble(.Position.MinReverse, e.Elements("minRevPosition").Value)
            XMLHelper.ParseBoolean(.Position.AbortOnPositionError, e.Elements("abortPosError").Value)
            XMLHelper.ParseDouble(.Position.MaxError, e.Elements("maxPositionError").Value)
            XMLHelper.ParseDouble(.Position.Tolerance, e.Elements("targetTolerance").Value)
            XMLHelper.ParseDouble(.Position.LagTime, e.Elements("positionLagTime").Value)

            ' Unlike the other fields, these locals start at False and 0 rather than at the
            ' position's current values. Both reach Position together through LoadForPersistence
            ' instead of through separate setters.
            Dim m_absenc As Boolean
            XMLHelper.ParseBoolean(m_absenc, e.Elements("isAbsoluteEncoder").Value)
            Dim m_absencOffset As Integer
            XMLHelper.ParseInteger(m_absencOffset, e.Elements("absoluteEncoderOffset").Value)

            .Position.LoadForPersistence(m_absenc, m_absencOffset)

            XMLHelper.ParseDouble(.Speed.Max, e.Elements("maxSpeed").Value)
            XMLHelper.ParseDouble(.Speed.DefaultValue, e.Elements("defaultSpeed").Value)
            XMLHelper.ParseDouble(.Speed.DefaultAccel, e.Elements("defaultAccel").Value)
            XMLHelper.ParseInteger(.Speed.MaxJoggingPercentage, e.Elements("maxJoggingPercentage").Value)
            XMLHelper.ParseInteger(.Speed.MinJoggingPercentage, e.Elements("minJoggingPercentage").Value)
            XMLHelper.ParseDouble(.Speed.ForwardSLZSpeed, e.Elements("forwardSLZSpeed").Value)
            XMLHelper.ParseDouble(.Speed.ForwardSLZPosition, e.Elements("forwardSLZPosition").Value)
            XMLHelper.ParseDouble(.Speed.ReverseSLZSpeed, e.Elements("reverseSLZSpeed").Value)
            XMLHelper.ParseDouble(.Speed.ReverseSLZPosition, e.Elements("reverseSLZPosition").Value)

            'Before introducing defaultDecel XML tag, deceleration was hard-coded at twice the acceleration in during
            'playback. Many saved shows were simulated under this assumption. To preserve that behavior, we set 
            'DefaultDecel to DefaultAccel if the tag is not found.
            If String.IsNullOrEmpty(e.Elements("defaultDecel").Value) Then
                ' Example: a file with defaultAccel 200 and no defaultDecel element loads with
                ' DefaultDecel 200, while a file with defaultDecel 150 keeps 150.
                .Speed.DefaultDecel = .Speed.DefaultAccel
            Else
                XMLHelper.ParseDouble(.Speed.DefaultDecel, e.Elements("defaultDecel").Value)
            End If

            XMLHelper.ParseInteger(.PidTuning.PGain, e.Elements("pGain").Value)
            XMLHelper.ParseInteger(.PidTuning.DGain, e.Elements("dGain").Value)
            XMLHelper.ParseInteger(.PidTuning.DSampling, e.Elements("dSampling").Value)
            XMLHelper.ParseInteger(.PidTuning.IGain, e.Elements("iGain").Value)
            XMLHelper.ParseInteger(.PidTuning.ILimit, e.Elements("iLimit").Value)

            If SceneryMapper IsNot Nothing Then
                ' The scenery mapper receives the whole motor element plus the motor, and its
                ' result replaces the Scenery object, so none of the inline wagon or track
                ' elements are read on this branch.
                .Scenery = SceneryMapper.Load(e, m)
            Else
                Dim m_style = .Scenery.WagonStyle
                XMLHelper.ParseEnum(m_style, e.Elements("wagonStyle").Value)
                .Scenery.WagonStyle = m_style

                XMLHelper.ParseDouble(.Scenery.WagonSizeX, e.Elements("wagonSizeX").Value)
                XMLHelper.ParseDouble(.Scenery.WagonSizeY, e.Elements("wagonSizeY").Value)
                XMLHelper.ParseDouble(.Scenery.WagonSizeZ, e.Elements("wagonSizeZ").Value)

                XMLHelper.ParseDouble(.Scenery.WagonOriginX, e.Elements("wagonOriginX").Value)
                XMLHelper.ParseDouble(.Scenery.WagonOriginY, e.Elements("wagonOriginY").Value)
                XMLHelper.ParseDouble(.Scenery.WagonOriginZ, e.Elements("wagonOriginZ").Value)

                XMLHelper.ParseDouble(.Scenery.WagonOrientationX, e.Elements("wagonOrientationX").Value)
                XMLHelper.ParseDouble(.Scenery.WagonOrientationY, e.Elements("wagonOrientationY").Value)
                XMLHelper.ParseDouble(.Scenery.WagonOrientationZ, e.Elements("wagonOrientationZ").Value)

                XMLHelper.ParseDouble(.Scenery.TrackOrientationX, e.Elements("trackOrientationX").Value)
                XMLHelper.ParseDouble(.Scenery.TrackOrientationY, e.Elements("trackOrientationY").Value)
                XMLHelper.ParseDouble(.Scenery.TrackOrientationZ, e.Elements("trackOrientationZ").Value)

                XMLHelper.ParseBoolean(.Scenery.WagonRotationClockwise, e.Elements("wagonRotationClockwise").Value)
                XMLHelper.ParseInteger(.Scenery.PeriaktosSides, e.Elements("sides").Value)
            End If

            'Before introducing the <ldUnits> XML tag, units were hard-coded as being in Newtons
            'for the purposes of the comparison (over-, underweight) operations. Finally ditching
            'that assumption if the tag is not found, so that the original - and incorrect - applied logic
            'can be reproduced, with the exception that the behaviors will be conditional on units being
            'set in Newtons only. Otherwise, future behaviors based on unamended defaults might not be
            'intended by users.
            XMLHelper.ParseDouble(.LoadCell.ScalingFactor, e.Elements("ldScaling").Value)
            XMLHelper.ParseDouble(.LoadCell.OffsetFactor, e.Elements("ldOffset").Value)
            XMLHelper.ParseDouble(.LoadCell.UnderweightThreshold, e.Elements("ldUnderweight").Value)
            XMLHelper.ParseDouble(.LoadCell.OverweightThreshold, e.Elements("ldOverweight").Value)
            XMLHelper.ParseDouble(.LoadCell.AuxWeightThreshold, e.Elements("ldAuxWeight").Value)
            ' As with positionUnits, ldUnits goes through a local seeded with the current units
            ' and is assigned back once parsed.
            Dim m_units = .LoadCell.Units
            XMLHelper.ParseEnum(m_units, e.Elements("ldUnits").Value)
            .LoadCell.Units = m_units

            ' The axis type local is typed Object, so its parsed result is cast back to AxisTypes
            ' with CType before assignment.
            Dim m_axisTyp As Object = .AxisType
            XMLHelper.ParseEnum(m_axisTyp, e.Elements("axisTyp").Value)
            .AxisType = CType(m_axisTyp, AxisTypes)

            ' Falls back to the scenery element wagonRotationClockwise when clockwiseRotation is
            ' missing or empty. Example: a file holding only wagonRotationClockwise True loads
            ' IsClockwiseRotation True; when both are present, clockwiseRotation wins.
            If String.IsNullOrEmpty(e.Elements("clockwiseRotation").Value) Then
                XMLHelper.ParseBoolean(.IsClockwiseRotation, e.Elements("wagonRotationClockwise").Value)
            Else
                XMLHelper.ParseBoolean(.IsClockwiseRotation, e.Elements("clockwiseRotation").Value)
            End If


            XMLHelper.ParseDouble(.SoftStopTime, e.Elements("softStopTime").Value)

            'If the simulation version tag is missing, we need to default it to the version from which Motor objects
            'would from then forward inherit a symmetric acceleration/deceleration as a Spike defining behavior.
            'Stagehand versions 4.1.2 or later are compatible with show files that would lack that tag without risking 
            'unwanted deviations from intended behavior.
            If String.IsNullOrEmpty(e.Elements("SimulationVersion").Value) Then
                ' This constant replaces the motor's current version only when the element is
                ' missing or empty; otherwise the stored text is used as is.
                .SimulatingHardwareVersion = StagehandHardware.StagehandHardwareInfo.SYMMETRIC_ACCEL_DECEL_HARDWARE_VERSION
            Else
                XMLHelper.ParseString(.SimulatingHardwareVersion, e.Elements("SimulationVersion").Value)
            End If

            ' Descendants searches every depth below e, not just direct children, and returns
            ' matches in document order, so spikes are added in the order they appear. Each spike
            ' is loaded with m.Position, which is why the position fields are parsed before this
            ' loop.
            Dim qSpikes As IEnumerable(Of XElement) = e.Descendants("spike")
            For Each spk_node As XElement In qSpikes
                Dim spk As Spikes.Spike = SpikeMapper.Load(spk_node, m.Position, m)
                .Spikes.Add(spk)
            Next

            'Create the drive object based on the saved configuration information
            Dim qDrive As IEnumerable(Of XElement) = e.Descendants("drive")
            ' Only the first drive element in document order is used; without one, the motor keeps
            ' whatever Drive its constructor gave it.
            If qDrive.Count > 0 Then
                .Drive = DriveMapper.Load(qDrive.First, m)
            End If

            ' Cleared last, after every assignment above, so the returned motor starts out
            ' unmodified whatever those assignments did to the flags. These are the same seven
            ' flags that Save clears.
            .IsDirty = False
            .Connection.IsDirty = False
            .Scenery.IsDirty = False
            .Position.IsDirty = False
            .PidTuning.IsDirty = False
            .Speed.IsDirty = False
            .LoadCell.IsDirty = False
        End With

        Return m
    End Function

End Class
End Namespace
