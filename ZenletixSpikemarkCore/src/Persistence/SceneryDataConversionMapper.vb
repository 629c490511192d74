Imports System.IO
Imports System.Xml
Imports System.Windows.Media.Media3D

Namespace Persistence
''' <summary>
''' Writes scenery in sceneryVersion 2 layout. On load it converts older records (those without
''' sceneryVersion): sizes become positive, stored orientation moves to track orientation, and
''' cart origins are recomputed.
''' </summary>
Public Class SceneryDataConversionMapper
    Implements ISceneryDataMapper

    ''' <summary>
    ''' Written as a string value, not a number.
    ''' </summary>
    Private Const VERSION As String = "2"
    Private _motor As Motor
    Private _materialMapper As SceneryMaterialDataMapper

    Sub New()
        Me._materialMapper = New SceneryMaterialDataMapper
    End Sub

    Public Sub Save(writer As XmlWriter, item As Object) Implements ISceneryDataMapper.Save
        Dim s As Scenery = DirectCast(item, Scenery)

        writer.WriteStartElement("sceneryVersion")
        writer.WriteValue(VERSION)
        writer.WriteEndElement()

        writer.WriteStartElement("wagonStyle")
        writer.WriteValue(s.WagonStyle)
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

        Me._materialMapper.Save(writer, s.SceneryMaterial)
        ' The material is marked clean only after its mapper has written it.
        s.SceneryMaterial.IsDirty = False

    End Sub

    ''' <summary>
    ''' Create depends on _motor, so it must be set first. The call through IDataMapper.Create
    ''' reuses whichever motor was stored last.
    ''' </summary>
    Public Function Load(e As XElement, m As Motor) As Scenery Implements ISceneryDataMapper.Load
        Me._motor = m
        Return DirectCast(Me.Create(e), Scenery)
    End Function

    'Create the scenery from the current motor
    Public Function Create(e As XElement, m As Motor, Optional owner As Object = Nothing) As Object
        Me._motor = m
        Return Me.Create(e, owner)
    End Function

    Public Function Create(ByVal e As XElement, Optional owner As Object = Nothing) As Object Implements IDataMapper.Create
        ' Fills the motor's existing Scenery in place and returns that same object; no new Scenery
        ' is created.
        Dim s As Scenery = Me._motor.Scenery
        ' A record with sceneryVersion (as Save writes it) is already converted and is read as
        ' written, so its track orientation and origin are not converted a second time.
        If Not String.IsNullOrEmpty(e.<sceneryVersion>.Value) Then Return New SceneryDataMapper3().Load(e, Me._motor)
        XMLHelper.ParseEnum(s.WagonStyle, e.<wagonStyle>.Value)
        Dim wagonSizeX As Double
        XMLHelper.ParseDouble(wagonSizeX, e.<wagonSizeX>.Value)
        Dim wagonSizeY As Double
        XMLHelper.ParseDouble(wagonSizeY, e.<wagonSizeY>.Value)
        Dim wagonSizeZ As Double
        XMLHelper.ParseDouble(wagonSizeZ, e.<wagonSizeZ>.Value)

        'Versions prior to 2.0.80 allowed negative wagon sizes. Changing this to always be positive variable due to
        'side effects with the motor algorithm for figuring out direction to travel on the track
        s.WagonSizeX = Math.Abs(wagonSizeX)
        ' Example: a stored size of -4 loads as 4. The cart origin below is computed from these
        ' positive sizes.
        s.WagonSizeY = Math.Abs(wagonSizeY)
        s.WagonSizeZ = Math.Abs(wagonSizeZ)

        'first load orientation values prior to 2.0.80
        XMLHelper.ParseDouble(s.TrackOrientationX, e.<wagonOrientationX>.Value)
        ' An older record keeps the track orientation in its wagonOrientation elements.
        XMLHelper.ParseDouble(s.TrackOrientationY, e.<wagonOrientationY>.Value)
        XMLHelper.ParseDouble(s.TrackOrientationZ, e.<wagonOrientationZ>.Value)

        'orientation values prior to 2.0.80 were stored in the same property as 
        'orientation values after 2.0.80. However, prior to 2.0.80, orientationX,Y,Z
        'represented Fixed angles in X,Y,Z coordinate system. Now orientationX,Y,Z represents 
        'Tait-Bryan angles in Z,X,Y coordinate system (Standard sequence of Euler Angles for 3d) 
        '(i.e Yaw, Pitch, Roll)

        s.WagonOrientationX = 0
        s.WagonOrientationY = 0
        s.WagonOrientationZ = 0

        'If Scenery is of type Cart, 
        If s.WagonStyle = WagonType.winch Then
            ' The branch relies on WagonStyle being parsed first and on the sizes already being
            ' positive. Example: size X 8 gives an offset of 4.
            Dim wagonOriginX As Double = s.WagonSizeX / 2  'This has been set to half the length of the scenery (2.0.80)
            Dim wagonOriginZ As Double
            Dim wagonOriginXX As Double
            Dim wagonOriginYY As Double

            XMLHelper.ParseDouble(wagonOriginZ, e.<wagonOriginZ>.Value)
            XMLHelper.ParseDouble(wagonOriginXX, e.<wagonOriginX>.Value)
            XMLHelper.ParseDouble(wagonOriginYY, e.<wagonOriginY>.Value)

            'Previous origin was equal to where the scenery is attached to the track
            'Since cart line will be different this is how the origin equation looks 
            'in spikemark code: (CubeLength/2, 0, 0) then rotate (RotY, RotX, RotZ) then 
            'translate (Xtranslate, Y translate, 0)

            Dim translate As New TranslateTransform3D(wagonOriginX, 0, 0)

            ' Transform3DGroup applies its children in the order added: offset, rotate about Y,
            ' then X, then Z (angles in degrees), then move to the old origin. Changing the add
            ' order changes the result.
            Dim scenery3dTransform As New Transform3DGroup
            scenery3dTransform.Children.Add(translate)

            Dim rotationTrackOrientationY As New AxisAngleRotation3D(New Vector3D(0, 1, 0), s.TrackOrientationY)
            Dim trackOrientationTransformY As New RotateTransform3D(rotationTrackOrientationY)
            scenery3dTransform.Children.Add(trackOrientationTransformY)

            Dim rotationTrackOrientationX As New AxisAngleRotation3D(New Vector3D(1, 0, 0), s.TrackOrientationX)
            Dim trackOrientationTransformX As New RotateTransform3D(rotationTrackOrientationX)
            scenery3dTransform.Children.Add(trackOrientationTransformX)

            Dim rotationTrackOrientationZ As New AxisAngleRotation3D(New Vector3D(0, 0, 1), s.TrackOrientationZ)
            Dim trackOrientationTransformZ As New RotateTransform3D(rotationTrackOrientationZ)
            scenery3dTransform.Children.Add(trackOrientationTransformZ)

            ' The old origin from the file becomes the final translation.
            Dim translateToTrackPosition As New TranslateTransform3D(wagonOriginXX, wagonOriginYY, wagonOriginZ)
            scenery3dTransform.Children.Add(translateToTrackPosition)

            'figure out point to put origin 
            Dim scene3dPosition As Point3D = scenery3dTransform.Transform(New Point3D(0, 0, 0))

            ' The new origin is where the point (0,0,0) ends up after the transform. Example: size
            ' X 4, all angles zero and old origin (1,2,3) give (3,2,3).
            s.WagonOriginZ = scene3dPosition.Z
            s.WagonOriginX = scene3dPosition.X
            s.WagonOriginY = scene3dPosition.Y
        Else

            'wagon type Box or Array

            XMLHelper.ParseDouble(s.WagonOriginX, e.<wagonOriginX>.Value)
            ' Box and Array origins are kept as stored; only Cart origins are recomputed.
            XMLHelper.ParseDouble(s.WagonOriginZ, e.<wagonOriginZ>.Value)
            XMLHelper.ParseDouble(s.WagonOriginY, e.<wagonOriginY>.Value)
        End If

        XMLHelper.ParseBoolean(s.WagonRotationClockwise, e.<wagonRotationClockwise>.Value)

        'Periaktos faces
        XMLHelper.ParseInteger(s.PeriaktosSides, e.<sides>.Value)

        'Scenery Color
        s.SceneryMaterial.IsDirty = False

        ' Returns the motor's own Scenery, so the caller and the motor share this object.
        Return s
    End Function

End Class
End Namespace
