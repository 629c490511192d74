''' <summary>
''' Simplistic way to do a serialization - better than old xml - need to handle schema changes better - without needing all data upfront.
''' </summary>
Namespace Persistence

#Region "Scenery"
    ''' <summary>
    ''' Writes a scenery's wagon style, size, origin and orientation, track orientation, side count
    ''' and material as flat XML elements, and reads them back into the scenery that a motor already
    ''' holds. Load stores the motor in a field and then calls Create, which reads that field, so
    ''' Load must run before Create can find the scenery. When sceneryVersion is absent or empty,
    ''' the whole element goes to the conversion mapper instead of the field-by-field parse. Both
    ''' saving and the versioned load finish by clearing the material's dirty flag.
    ''' </summary>
    <CodeAnalysis.SuppressMessage("Microsoft.Design", "CA1062:ValidateArgumentsOfPublicMethods")>
    Public Class SceneryDataMapper3
        Implements ISceneryDataMapper

        ''' <summary>
        ''' Written as the first element on save; Create only checks that a version is present and
        ''' never compares it with this value.
        ''' </summary>
        Private Const VERSION As String = "2"

        Dim _conversionMapper As New SceneryDataConversionMapper
        Dim _materialMapper As New SceneryMaterialDataMapper

        Dim _motor As Motor

        ''' <summary>
        ''' The element names written here must match the ones Create reads, because the two methods
        ''' are paired only by these strings.
        ''' </summary>
        Public Sub Save(writer As Xml.XmlWriter, item As Object) Implements ISceneryDataMapper.Save
            Dim s As Scenery = CType(item, Scenery)

            writer.WriteStartElement("sceneryVersion")
            writer.WriteValue(VERSION)
            writer.WriteEndElement()

            writer.WriteStartElement("wagonStyle")
            ' The enum is stored as its integer value, and Create turns it back into the enum with
            ' ParseEnum.
            writer.WriteValue(CType(s.WagonStyle, Integer))
            writer.WriteEndElement()

            writer.WriteStartElement("wagonSizeX")
            writer.WriteValue(s.WagonSizeX)
            writer.WriteEndElement()

            writer.WriteStartElement("wagonSizeY")
            writer.WriteValue(s.WagonSizeY)
            writer.WriteEndElement()

            writer.WriteStartElement("wagonSizeZ")
            writer.WriteValue(s.WagonSizeZ)
            writer.WriteEndElement()

            writer.WriteStartElement("wagonOriginX")
            writer.WriteValue(s.WagonOriginX)
            writer.WriteEndElement()

            writer.WriteStartElement("wagonOriginY")
            writer.WriteValue(s.WagonOriginY)
            writer.WriteEndElement()

            writer.WriteStartElement("wagonOriginZ")
            writer.WriteValue(s.WagonOriginZ)
            writer.WriteEndElement()

            writer.WriteStartElement("wagonOrientationX")
            writer.WriteValue(s.WagonOrientationX)
            writer.WriteEndElement()

            writer.WriteStartElement("wagonOrientationY")
            writer.WriteValue(s.WagonOrientationY)
            writer.WriteEndElement()

            writer.WriteStartElement("wagonOrientationZ")
            writer.WriteValue(s.WagonOrientationZ)
            writer.WriteEndElement()

            writer.WriteStartElement("wagonRotationClockwise")
            writer.WriteValue(s.WagonRotationClockwise)
            writer.WriteEndElement()

            writer.WriteStartElement("trackOrientationX")
            writer.WriteValue(s.TrackOrientationX)
            writer.WriteEndElement()

            writer.WriteStartElement("trackOrientationY")
            writer.WriteValue(s.TrackOrientationY)
            writer.WriteEndElement()

            writer.WriteStartElement("trackOrientationZ")
            writer.WriteValue(s.TrackOrientationZ)
            writer.WriteEndElement()

            writer.WriteStartElement("sides")
            writer.WriteValue(s.PeriaktosSides)
            writer.WriteEndElement()

            ' The material mapper writes its elements beside the scenery fields under the same
            ' parent, which is why Create passes the same element to the material mapper's Load.
            _materialMapper.Save(writer, s.SceneryMaterial)
            ' Once the material has been written it counts as saved, so its dirty flag is cleared.
            s.SceneryMaterial.IsDirty = False
        End Sub

        Public Function Load(e As Xml.Linq.XElement, m As Motor) As Scenery Implements ISceneryDataMapper.Load
            _motor = m
            Return CType(Create(e), Scenery)
        End Function

        Public Function Create(e As XElement, Optional owner As Object = Nothing) As Object Implements ISceneryDataMapper.Create
            ' The fields are parsed into the motor's existing Scenery, and that same instance is
            ' returned; no new object is created.
            Dim currentScenery As Scenery = _motor.Scenery

            ' if the file contains the version then parse with this
            Dim fileVersion As String = Nothing
            ' Value gives the text of the first matching element, or Nothing when there is none,
            ' so a file without the tag leaves fileVersion empty.
            XMLHelper.ParseString(fileVersion, e.Elements("sceneryVersion").Value)

            ' if the version is missing, then process as VB legacy conversion
            If String.IsNullOrEmpty(fileVersion) Then
                ' This legacy result is returned as it is, so the material load and the dirty
                ' reset below run only for versioned files.
                Return _conversionMapper.Create(e, _motor, owner)
            End If

            ' Each property is passed ByRef, which Visual Basic handles by copying the value back
            ' into the property once the helper returns.
            XMLHelper.ParseEnum(currentScenery.WagonStyle, e.Elements("wagonStyle").Value)
            XMLHelper.ParseDouble(currentScenery.WagonSizeX, e.Elements("wagonSizeX").Value)
            XMLHelper.ParseDouble(currentScenery.WagonSizeY, e.Elements("wagonSizeY").Value)
            XMLHelper.ParseDouble(currentScenery.WagonSizeZ, e.Elements("wagonSizeZ").Value)
            XMLHelper.ParseDouble(currentScenery.WagonOriginX, e.Elements("wagonOriginX").Value)
            XMLHelper.ParseDouble(currentScenery.WagonOriginY, e.Elements("wagonOriginY").Value)
            XMLHelper.ParseDouble(currentScenery.WagonOriginZ, e.Elements("wagonOriginZ").Value)
            XMLHelper.ParseDouble(currentScenery.WagonOrientationX, e.Elements("wagonOrientationX").Value)
            XMLHelper.ParseDouble(currentScenery.WagonOrientationY, e.Elements("wagonOrientationY").Value)
            XMLHelper.ParseDouble(currentScenery.WagonOrientationZ, e.Elements("wagonOrientationZ").Value)
            XMLHelper.ParseDouble(currentScenery.TrackOrientationX, e.Elements("trackOrientationX").Value)
            XMLHelper.ParseDouble(currentScenery.TrackOrientationY, e.Elements("trackOrientationY").Value)
            XMLHelper.ParseDouble(currentScenery.TrackOrientationZ, e.Elements("trackOrientationZ").Value)
            XMLHelper.ParseBoolean(currentScenery.WagonRotationClockwise, e.Elements("wagonRotationClockwise").Value)
            XMLHelper.ParseInteger(currentScenery.PeriaktosSides, e.Elements("sides").Value)
            _materialMapper.Load(e, currentScenery)

            ' A freshly loaded material matches its file, so it starts out clean.
            currentScenery.SceneryMaterial.IsDirty = False
            Return currentScenery
        End Function
    End Class

#End Region

End Namespace
