' Holds one offset and one angle for a single axis of motion and hands them out as WPF 3D
' transforms or quaternions. Subclasses write Offset and Angle from their source data and call
' NotifyAxisPositionChanged to raise AxisPositionChanged, because the setters only raise the
' HasUpdate flag. A consumer reads HasUpdate and copies the values onto its own transforms through
' the Update and Generate methods. Nothing in this class sets HasUpdate back to False, so clearing
' it is left to the consumer.
Option Strict On
Imports System.Windows.Media.Media3D
Imports Ab3d.Common

Public MustInherit Class BaseSingleAxisProvider
    Implements ISingleAxisPositionProvider

    Public Overridable Property Offset As Double Implements ISingleAxisPositionProvider.Offset
        Get
            Return _offset
        End Get
        Set(value As Double)
            ' Only a real change marks the provider dirty: writing 2.5 when _offset is already 2.5
            ' leaves HasUpdate as it was, while writing 3 sets it True.
            If value <> _offset Then
                _offset = value
                Me.HasUpdate = True
            End If
        End Set
    End Property
    Protected _offset As Double

    Public Overridable Property Angle As Double Implements ISingleAxisPositionProvider.Angle
        Get
            Return _angle
        End Get
        Set(value As Double)
            ' Same change check as Offset, so re-applying an unchanged angle does not set
            ' HasUpdate.
            If value <> _angle Then
                _angle = value
                Me.HasUpdate = True
            End If
        End Set
    End Property
    Protected _angle As Double

    Public Overridable Property HasUpdate As Boolean Implements ISingleAxisPositionProvider.HasUpdate
        Get
            Return Me._HasUpdate
        End Get
        Set(value As Boolean)
            Me._HasUpdate = value
        End Set
    End Property
    Private _HasUpdate As Boolean

    Public Event AxisPositionChanged As EventHandler Implements ISingleAxisPositionProvider.AxisPositionChanged

    ''' <summary>
    ''' Each translation method writes Offset onto one axis of the caller's transform and leaves the
    ''' other two offsets as they were.
    ''' </summary>
    Public Overridable Sub UpdateTranslationX(ByRef transform As TranslateTransform3D) Implements ISingleAxisPositionProvider.UpdateTranslationX
        transform.OffsetX = Me.Offset
    End Sub

    Public Overridable Sub UpdateTranslationY(ByRef transform As TranslateTransform3D) Implements ISingleAxisPositionProvider.UpdateTranslationY
        transform.OffsetY = Me.Offset
    End Sub

    Public Overridable Sub UpdateTranslationZ(ByRef transform As TranslateTransform3D) Implements ISingleAxisPositionProvider.UpdateTranslationZ
        transform.OffsetZ = Me.Offset
    End Sub

    Public Overridable Sub UpdateRotation(ByRef rotation As AxisAngleRotation3D) Implements ISingleAxisPositionProvider.UpdateRotation
        rotation.Angle = Me.Angle
    End Sub

    Public Overridable Sub UpdateRotation(ByRef rotation As QuaternionRotation3D) Implements ISingleAxisPositionProvider.UpdateRotation
        Throw New NotImplementedException
    End Sub

    ''' <summary>
    ''' The WPF Quaternion constructor takes the angle in degrees, so Angle is read as degrees about
    ''' the axis given by Constants.
    ''' </summary>
    Public Overridable Function GenerateRotationX() As Quaternion Implements ISingleAxisPositionProvider.GenerateRotationX
        Return New Quaternion(Constants.XAxis, Me.Angle)
    End Function

    Public Overridable Function GenerateRotationY() As Quaternion Implements ISingleAxisPositionProvider.GenerateRotationY
        Return New Quaternion(Constants.YAxis, Me.Angle)
    End Function

    Public Overridable Function GenerateRotationZ() As Quaternion Implements ISingleAxisPositionProvider.GenerateRotationZ
        Return New Quaternion(Constants.ZAxis, Me.Angle)
    End Function

    Protected Sub NotifyAxisPositionChanged()
        RaiseEvent AxisPositionChanged(Me, EventArgs.Empty)
    End Sub

End Class
