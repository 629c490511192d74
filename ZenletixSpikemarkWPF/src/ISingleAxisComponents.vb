' Contracts for movement along one axis: one supplies minimum and maximum offset and angle limits
' with change events, and the other holds the current offset and angle and a HasUpdate flag, and
' writes them into WPF translate and rotation objects.
Imports System.Windows.Media.Media3D

Public Interface ISingleAxisLimitsProvider

    Event MinimumLimitChanged As EventHandler
    Event MaximumLimitChanged As EventHandler

    Property MinimumOffset As Double
    Property MaximumOffset As Double

    Property MinimumAngle As Double
    Property MaximumAngle As Double


End Interface


Public Interface ISingleAxisPositionProvider

    Event AxisPositionChanged As EventHandler

    Property HasUpdate As Boolean
    Property Offset As Double
    Property Angle As Double

    ''' <summary>
    ''' ByRef lets an implementer swap in a new transform for the caller.
    ''' </summary>
    Sub UpdateTranslationX(ByRef transform As TranslateTransform3D)
    Sub UpdateTranslationY(ByRef transform As TranslateTransform3D)
    Sub UpdateTranslationZ(ByRef transform As TranslateTransform3D)

    Sub UpdateRotation(ByRef rotation As AxisAngleRotation3D)
    Sub UpdateRotation(ByRef rotation As QuaternionRotation3D)

    Function GenerateRotationX() As Quaternion
    Function GenerateRotationY() As Quaternion
    Function GenerateRotationZ() As Quaternion

End Interface
