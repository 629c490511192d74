' Value converters for WPF bindings in the show-control screens. They turn state objects, units,
' switch states and motor readings into brushes, symbols, visibility, booleans and feet-based
' offsets. The two state-icon converters cache brushes from application resources when they are
' constructed; the rest keep no state between calls. The multi-value converters read their inputs
' by position, so each MultiBinding must list its bindings in the order its Convert reads them.
' Most converters are one-way because their ConvertBack throws; only the boolean, divide,
' number-format, input-link, movement and switch-state converters write back. Comparisons such as
' Object = enum rely on late binding, which compiles only with Option Strict Off.
Imports System.Globalization
Imports System.Printing
Imports System.Windows
Imports System.Windows.Data
Imports System.Windows.Media
Imports System.Windows.Media.Animation
Imports System.Windows.Media.Media3D       ' For Point3D
Imports Zenletix.SpikemarkCore
Imports Zenletix.SpikemarkCore.Persistence.V2.Models

Namespace Converters

    ''' <summary>
    ''' Picks a brush for a fixture by the class of its current state object rather than by an enum
    ''' value. Each state is a distinct type under FxStates, so the dictionary key is the state's
    ''' Type.
    ''' </summary>
    Public Class FxStateToIconBrushConverter
        Implements IValueConverter

        ''' <summary>
        ''' The lookup is by exact runtime type, so a class derived from one of these keys has no
        ''' entry of its own and is not found.
        ''' </summary>
        Private icons As New Dictionary(Of Type, Windows.Media.Brush)

        ''' <summary>
        ''' Application.Current must exist and its resources must already be loaded when this
        ''' constructor runs. FindResource throws when a key is missing, so a renamed resource makes
        ''' the converter fail as soon as XAML creates it rather than on first use.
        ''' </summary>
        Public Sub New()
            ' Several keys are shared with MessengerStateToIconBrushConverter, such as
            ' StagehandComplete and StagehandIdle, so both views show the same icon for the same
            ' kind of state.
            icons.Add(GetType(FxStates.Disconnected), CType(Application.Current.FindResource("StagehandDisconnected"), Media.Brush))
            icons.Add(GetType(FxStates.Complete), CType(Application.Current.FindResource("StagehandComplete"), Media.Brush))
            icons.Add(GetType(FxStates.EStopped), CType(Application.Current.FindResource("StagehandEStop"), Media.Brush))
            icons.Add(GetType(FxStates.Idle), CType(Application.Current.FindResource("StagehandIdle"), Media.Brush))
            icons.Add(GetType(FxStates.SoftStopping), CType(Application.Current.FindResource("StagehandSoftStopping"), Media.Brush))
            icons.Add(GetType(FxStates.MovementLoaded), CType(Application.Current.FindResource("StagehandMovementLoaded"), Media.Brush))
            icons.Add(GetType(FxStates.ManualOutput), CType(Application.Current.FindResource("FxManual"), Media.Brush))
            icons.Add(GetType(FxStates.Running), CType(Application.Current.FindResource("FxRunning"), Media.Brush))
            icons.Add(GetType(FxStates.Faulted), CType(Application.Current.FindResource("FxFaulted"), Media.Brush))
            icons.Add(GetType(FxStates.Inactive), CType(Application.Current.FindResource("StagehandInactive"), Media.Brush))
        End Sub

        Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
            ' The value must be a non-null FxState. A null value has no GetType to call, and an
            ' unmapped type makes Item throw KeyNotFoundException.
            Dim state = CType(value, FxStates.FxState)
            Return icons.Item(state.GetType())
        End Function

        Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
            Throw New NotImplementedException()
        End Function

    End Class

    ''' <summary>
    ''' Uses the same type-keyed scheme as the fixture converter, but with five messenger states.
    ''' The Running state reuses the FxRunning brush.
    ''' </summary>
    Public Class MessengerStateToIconBrushConverter
        Implements IValueConverter

        Private icons As New Dictionary(Of Type, Windows.Media.Brush)

        Public Sub New()
            icons.Add(GetType(MessengerStates.Complete), CType(Application.Current.FindResource("StagehandComplete"), Media.Brush))
            icons.Add(GetType(MessengerStates.Idle), CType(Application.Current.FindResource("StagehandIdle"), Media.Brush))
            icons.Add(GetType(MessengerStates.MovementLoaded), CType(Application.Current.FindResource("StagehandMovementLoaded"), Media.Brush))
            icons.Add(GetType(MessengerStates.Inactive), CType(Application.Current.FindResource("StagehandInactive"), Media.Brush))
            icons.Add(GetType(MessengerStates.Running), CType(Application.Current.FindResource("FxRunning"), Media.Brush))
        End Sub

        Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
            ' The preconditions match the fixture converter: the value must be non-null and of one
            ' of the five registered types.
            Dim state = CType(value, MessengerStates.MessengerState)
            Return icons.Item(state.GetType())
        End Function

        Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
            Throw New NotImplementedException()
        End Function

    End Class

    ''' <summary>
    ''' Negates a Boolean in both directions, so a two-way binding can drive an Enabled or Checked
    ''' property from its opposite flag.
    ''' </summary>
    Public Class InverseBooleanConverter
        Implements IValueConverter

        Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
            ' A null value passes through as null rather than becoming True, so an unset source
            ' leaves the target at null.
            If value Is Nothing Then
                Return value
            End If
            Return Not CType(value, Boolean)
        End Function

        Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
            ' There is no null check here. VB converts Nothing to Boolean as False, so a null from
            ' the target is written back to the source as True.
            Return Not CType(value, Boolean)
        End Function

    End Class

    Public Class PositionUnitsToAsciiSymbolConverter
        Implements IValueConverter

        ''' <summary>
        ''' Gives the short unit label shown after a number. Feet, inches and the degree case return
        ''' a Char, while the others return a String; a Text binding turns either into text.
        ''' </summary>
        Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
            Dim units = CType(value, PositionUnits)
            Select Case units
                Case PositionUnits.counts : Return "cts"
                Case PositionUnits.degrees : Return Chr(176)
                Case PositionUnits.feet : Return "'"c
                Case PositionUnits.inches : Return """"c
                Case PositionUnits.millimeters : Return "mm"
                Case PositionUnits.meters : Return "m"
                ' Any unit without a case, including a value added to PositionUnits later, gets an
                ' empty label rather than an error.
                Case Else : Return ""
            End Select

        End Function

        Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
            Throw New NotImplementedException()
        End Function

    End Class

    ''' <summary>
    ''' Lightens the row background for an active stagehand and greys it otherwise.
    ''' </summary>
    Public Class StagehandActiveToBrushConverter
        Implements IValueConverter

        Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
            ' A null value converts to False, so a missing flag shows LightGray.
            If CType(value, Boolean) Then
                Return Windows.Media.Brushes.White
            End If
            ' The Brushes members are shared frozen instances, so they cost nothing per call and
            ' cannot be modified.
            Return Windows.Media.Brushes.LightGray
        End Function

        Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
            Throw New NotImplementedException()
        End Function

    End Class

    ''' <summary>
    ''' Turns a height into the centre point of a 3D model, for use as a transform centre.
    ''' </summary>
    Public Class ZToCenterPointConverter
        Implements IValueConverter

        Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
            ' The test needs exactly a boxed Double. An Integer, a String or null all give the
            ' origin rather than being converted.
            If Not TypeOf (value) Is Double Then
                Return New Point3D(0, 0, 0)
            End If

            Dim height = CType(value, Double)
            ' Only Z is halved, and X and Y stay at zero. For example, a height of 4.0 gives (0,
            ' 0, 2.0), the midpoint of a body standing on the XY plane.
            Return New Point3D(0, 0, height / 2)
        End Function

        Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
            Throw New NotImplementedException()
        End Function

    End Class

    ''' <summary>
    ''' Scales a bound Double by a divisor given as ConverterParameter, and multiplies it back on
    ''' write-back.
    ''' </summary>
    Public Class DivideByConverter
        Implements IValueConverter

        Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
            If Not TypeOf (value) Is Double Then
                Return Nothing
            End If

            Dim val = CType(value, Double)
            ' The parameter goes through VB's Object-to-Double conversion, so a XAML string such
            ' as "4" is parsed and a Double literal is used as is. A parameter that cannot be
            ' parsed throws.
            Dim div = CType(parameter, Double)

            ' For example, 10.0 with parameter "4" gives 2.5. A zero divisor gives Infinity, or
            ' NaN when the value is also 0, because Double division does not throw.
            Return val / div
        End Function

        Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
            If Not TypeOf (value) Is Double Then
                Return Nothing
            End If

            Dim val = CType(value, Double)
            Dim mul = CType(parameter, Double)

            ' This is the inverse of Convert with the same parameter, so 2.5 with "4" writes 10.0
            ' back and the pair round-trips.
            Return val * mul
        End Function

    End Class

    Public Class DoubleToTwoDecimalConverter
        Implements IValueConverter

        Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
            ' The pattern groups thousands and always shows two decimals. For example, 1234.5
            ' becomes "1,234.50" and 0.5 becomes "0.50", because the last integer placeholder is
            ' 0. The separators follow the thread's current culture.
            Return Format(value, "###,###,###,##0.00")
        End Function

        Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
            Dim d As Double
            ' TryParse also uses the current culture, so text typed with that culture's separators
            ' round-trips with Convert.
            If Double.TryParse(CType(value, String), d) Then
                Return d
            End If
            ' Text that does not parse, including an empty box, writes 0.0 to the source rather
            ' than leaving the old value.
            Return 0.0
        End Function

    End Class

    ''' <summary>
    ''' Fills an arrow when the bound flag agrees with the Boolean in ConverterParameter, and leaves
    ''' it unfilled otherwise.
    ''' </summary>
    Public Class IsPreviewToArrowFillConverter
        Implements IValueConverter

        Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
            If Not TypeOf (value) Is Boolean Then
                Return Nothing
            End If

            ' The parameter is converted with VB rules, so the XAML string "True" or "False"
            ' works.
            Dim isPreview = CType(parameter, Boolean)
            Dim isStep = CType(value, Boolean)

            ' The four branches reduce to one rule: LightSkyBlue when isStep equals isPreview,
            ' else Nothing. For example, value False with parameter "False" is filled, and value
            ' True with parameter "False" is not.
            If isPreview Then
                If isStep Then
                    Return Windows.Media.Brushes.LightSkyBlue
                Else
                    ' Returning Nothing gives the shape a null Fill, which draws no interior.
                    Return Nothing
                End If
            Else
                If isStep Then
                    Return Nothing
                Else
                    Return Windows.Media.Brushes.LightSkyBlue
                End If
            End If
        End Function

        Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
            Throw New NotImplementedException()
        End Function
    End Class

    ''' <summary>
    ''' Gives the rotation angle for a turntable from the motor position, optionally mirrored.
    ''' </summary>
    Public Class MotorPositionToTurntableRotationConverter
        Implements IMultiValueConverter

        Public Function Convert(values As Object(), targetType As System.Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object Implements IMultiValueConverter.Convert
            ' values(0) is the position and values(1) the invert flag. A position that is not yet
            ' a Double gives 0.0, so the graphic stays at rest until data arrives.
            If Not TypeOf (values(0)) Is Double Then
                Return 0.0
            End If

            Dim position As Double = CType(values(0), Double)
            Dim invert As Boolean = CType(values(1), Boolean)

            If invert Then
                ' For example, position 90 with invert True gives -90, so a turntable wired the
                ' other way still turns in the same direction on screen.
                position = -1 * position
            End If

            Return position
        End Function

        Public Function ConvertBack(value As Object, targetTypes() As System.Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object() Implements IMultiValueConverter.ConvertBack
            Throw New NotImplementedException()
        End Function

    End Class

    ''' <summary>
    ''' Gives the motor's current distance from its offset in feet for drawing.
    ''' </summary>
    Public Class MotorToCurrentOffsetConverter
        Implements IMultiValueConverter

        Public Function Convert(values() As Object, targetType As System.Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object Implements IMultiValueConverter.Convert
            ' The MultiBinding must supply five values in this order: Motor, offset, units,
            ' previewing flag and cue. A non-Motor first value returns 0.0 before the others are
            ' read.
            If Not TypeOf (values(0)) Is Motor Then
                Return 0.0
            End If

            Dim m As Motor = CType(values(0), Motor)
            Dim motorOffset As Double = CType(values(1), Double)
            Dim units As PositionUnits = CType(values(2), PositionUnits)
            Dim previewing As Boolean = CType(values(3), Boolean)
            Dim cue As OldCue = CType(values(4), OldCue)

            Dim position As Double
            ' While previewing, the live reading is ignored and the position is taken as 0. The
            ' result is then the negated offset; for example, offset 6 in feet units gives -6.
            If previewing Then
                position = 0
            Else
                position = m.Position.Value

            End If

            ' The offset is subtracted in motor units before converting. For example, position 30
            ' in with offset 6 gives 24 in, which the Inch case divides by 12 to give 2 ft.
            ' Counts, Degree and Foot pass through unchanged.
            Dim off As Double = position - motorOffset

            Select Case units
                Case PositionUnits.inches
                    off = off / 12
                Case PositionUnits.millimeters
                    ' Millimetre and metre results come from MeasurementConverter, while the inch
                    ' case above divides by 12 in place.
                    off = MeasurementConverter.ConvertMillimetersToFeet(off)
                Case PositionUnits.meters
                    off = MeasurementConverter.ConvertMetersToFeet(off)
            End Select

            Return off
        End Function

        Public Function ConvertBack(value As Object, targetTypes() As System.Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object() Implements IMultiValueConverter.ConvertBack
            Throw New NotImplementedException()
        End Function

    End Class

    ''' <summary>
    ''' Gives the forward limit's position relative to the motor offset in feet, shifted by the
    ''' current offset so it can be drawn alongside the motor marker.
    ''' </summary>
    Public Class MotorLimitsToLimitOffsetConverter
        Implements IMultiValueConverter

        Public Function Convert(values() As Object, targetType As System.Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object Implements IMultiValueConverter.Convert
            ' There is no type guard, so all four values, in the order forward limit, offset,
            ' units and current offset, must convert when this runs.
            Dim forward As Double = CType(values(0), Double)
            Dim motorOffset As Double = CType(values(1), Double)
            Dim units As PositionUnits = CType(values(2), PositionUnits)
            Dim motorCurrentOffset As Double = CType(values(3), Double)

            Dim off As Double = forward - motorOffset

            Select Case units
                Case Zenletix.SpikemarkCore.PositionUnits.inches
                    off = MeasurementConverter.ConvertInchesToFeet(off)
                Case Zenletix.SpikemarkCore.PositionUnits.millimeters
                    off = MeasurementConverter.ConvertMillimetersToFeet(off)
                Case Zenletix.SpikemarkCore.PositionUnits.meters
                    off = MeasurementConverter.ConvertMetersToFeet(off)
            End Select

            ' motorCurrentOffset is added after the unit conversion, so it must already be in the
            ' converted scale. For example, in feet, forward 20, offset 5 and current offset 3
            ' give 18.
            off = off + motorCurrentOffset

            Return off
        End Function

        Public Function ConvertBack(value As Object, targetTypes() As System.Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object() Implements IMultiValueConverter.ConvertBack
            Throw New NotImplementedException()
        End Function

    End Class

    ''' <summary>
    ''' Converts a raw position into feet relative to the motor offset. It takes a Double instead of
    ''' a Motor and ignores preview, unlike MotorToCurrentOffsetConverter.
    ''' </summary>
    Public Class MotorPositionToOffsetConverter
        Implements IMultiValueConverter

        Public Function Convert(values() As Object, targetType As System.Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object Implements IMultiValueConverter.Convert
            ' values(0) is the position, values(1) the offset and values(2) the units. A
            ' non-Double position gives 0.0.
            If Not TypeOf (values(0)) Is Double Then
                Return 0.0
            End If

            Dim position As Double = CType(values(0), Double)
            Dim motorOffset As Double = CType(values(1), Double)
            Dim units As PositionUnits = CType(values(2), PositionUnits)

            'now positions are calculated by x.Position - offset
            Dim off As Double = position - motorOffset

            ' Feet, counts, degrees and unlisted units keep the difference unchanged. For example,
            ' position 10 with offset 2.5 in feet gives 7.5.
            Select Case units
                Case PositionUnits.inches
                    off = MeasurementConverter.ConvertInchesToFeet(off)
                Case PositionUnits.millimeters 'GUI mm
                    off = MeasurementConverter.ConvertMillimetersToFeet(off)
                Case PositionUnits.meters 'GUI m
                    off = MeasurementConverter.ConvertMetersToFeet(off)
            End Select

            Return off
        End Function

        Public Function ConvertBack(value As Object, targetTypes() As System.Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object() Implements IMultiValueConverter.ConvertBack
            Throw New NotImplementedException()
        End Function

    End Class

    ''' <summary>
    ''' Chooses the motor status colour from the class of its state object.
    ''' </summary>
    Public Class MotorStateToBrushConverter
        Implements IMultiValueConverter

        Public Function Convert(values() As Object, targetType As System.Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object Implements IMultiValueConverter.Convert
            Dim state As MotorStates.MotorState = CType(values(0), MotorStates.MotorState)
            Dim previewing As Object = values(1) 'this value is off when cue is activated on/past eyeposition, use previewing boolean flag..
            ' A non-Boolean second value, such as an unset binding, is treated as not previewing.
            ' Returning Nothing leaves the element with no brush.
            If TypeOf (previewing) Is Boolean AndAlso CType(previewing, Boolean) Then
                Return Nothing
            End If

            ' Purple is the colour for any state type that none of the tests below matches.
            Dim stateColor As Color = System.Windows.Media.Colors.Purple
            ' Each If is separate and TypeOf also matches derived classes. A state matching
            ' several tests therefore takes the colour of the last one, so the order of these
            ' tests sets their precedence.
            If TypeOf state Is MotorStates.Complete Then stateColor = System.Windows.Media.Colors.Blue
            If TypeOf state Is MotorStates.Disconnected Then stateColor = System.Windows.Media.Colors.Gray
            If TypeOf state Is MotorStates.EStop Or
                TypeOf state Is MotorStates.FwdLimit Or
                TypeOf state Is MotorStates.RevLimit Or
                TypeOf state Is MotorStates.SoftStopping Or
                TypeOf state Is MotorStates.PositionError Or
                TypeOf state Is MotorStates.GroupError Or
                TypeOf state Is MotorStates.EStop Or
                TypeOf state Is MotorStates.UltimateLimit Or
                TypeOf state Is MotorStates.XGroove Or
                TypeOf state Is MotorStates.DriveFault Or
                TypeOf state Is MotorStates.Overweight Or
                TypeOf state Is MotorStates.Underweight Or
                TypeOf state Is MotorStates.LoadCellMismatchAbort Or
                TypeOf state Is MotorStates.FwdInterlock Or
                TypeOf state Is MotorStates.RevInterlock Or
                TypeOf state Is MotorStates.AllStopInterlock Or
                TypeOf state Is MotorStates.BrakeFault Or
                TypeOf state Is MotorStates.ExternalFault Then stateColor = System.Windows.Media.Colors.Yellow

            ' Idle is tested after the fault group, so an Idle state is LightYellow even if its
            ' class also matches an earlier test.
            If TypeOf state Is MotorStates.Idle Then stateColor = System.Windows.Media.Colors.LightYellow
            If TypeOf state Is MotorStates.PercentJogForward Or
                TypeOf state Is MotorStates.PercentJogReverse Or
                TypeOf state Is MotorStates.PercentJogStopped Or
                TypeOf state Is MotorStates.MotionBase Or
                TypeOf state Is MotorStates.MoveToPositionFwd Or
                TypeOf state Is MotorStates.MoveToPositionRev Then stateColor = System.Windows.Media.Colors.LightGreen
            If TypeOf state Is MotorStates.RunningFwdStrictTiming Or
                TypeOf state Is MotorStates.RunningFwdTargetWindow Or
                TypeOf state Is MotorStates.RunningRevStrictTiming Or
                TypeOf state Is MotorStates.RunningRevTargetWindow Then stateColor = System.Windows.Media.Colors.LimeGreen
            ' MovementLoaded and Inactive come last, so they override every earlier colour for a
            ' state that also matches those tests.
            If TypeOf state Is MotorStates.MovementLoaded Then stateColor = System.Windows.Media.Colors.Red
            If TypeOf state Is MotorStates.Inactive Then stateColor = System.Windows.Media.Colors.Black
            ' A new brush is made on every call, so callers may change it without affecting other
            ' elements.
            Return New System.Windows.Media.SolidColorBrush(stateColor) With {.Opacity = 1.0}
        End Function

        Public Function ConvertBack(value As Object, targetTypes() As System.Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object() Implements IMultiValueConverter.ConvertBack
            Throw New NotImplementedException()
        End Function

    End Class

    ''' <summary>
    ''' Inch divides by 12, so 18 in becomes 1.5. Counts, Degree, Foot and unlisted units pass
    ''' through unchanged. A missing units value or a non-Double distance gives 0.0.
    ''' </summary>
    Public Class MotorUnitsToPixelsConverter
        Implements IMultiValueConverter

        ''' <summary>
        ''' The order here is units first and distance second, the reverse of the offset converters,
        ''' which take the position first.
        ''' </summary>
        Public Function Convert(values() As Object, targetType As System.Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object Implements IMultiValueConverter.Convert
            If Not TypeOf (values(0)) Is Zenletix.SpikemarkCore.PositionUnits Then
                Return 0.0
            End If

            If Not TypeOf (values(1)) Is Double Then
                Return 0.0
            End If

            Dim units As PositionUnits = CType(values(0), PositionUnits)
            Dim distance As Double = CType(values(1), Double)

            Select Case units
                Case PositionUnits.counts
                    Return distance
                Case PositionUnits.degrees
                    Return distance
                Case PositionUnits.feet
                    Return distance
                Case PositionUnits.inches
                    Return distance / 12
                Case PositionUnits.millimeters
                    ' Millimetres and metres are converted to feet by MeasurementConverter.
                    ' Together with the inch division, every length unit comes out in feet.
                    Return MeasurementConverter.ConvertMillimetersToFeet(distance)
                Case PositionUnits.meters
                    Return MeasurementConverter.ConvertMetersToFeet(distance)
                Case Else
                    Return distance
            End Select
        End Function

        Public Function ConvertBack(value As Object, targetTypes() As System.Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object() Implements IMultiValueConverter.ConvertBack
            Throw New NotImplementedException()
        End Function

    End Class

    ''' <summary>
    ''' Finds the movement in a cue that belongs to the selected stagehand, so a detail panel can
    ''' bind to it.
    ''' </summary>
    Public Class FxMovementToMotorConverter
        Implements IMultiValueConverter

        Public Function Convert(values() As Object, targetType As System.Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object Implements IMultiValueConverter.Convert
            ' values(0) is the selected stagehand and values(1) the cue. The cue must not be null,
            ' because its Children are read next.
            Dim selectedStagehand As Stagehand = CType(values(0), Stagehand)
            Dim cue As OldCue = CType(values(1), OldCue)

            ' Is compares references, so only the same Stagehand instance matches and an equal
            ' copy does not. The first match wins if a cue holds several movements for one
            ' stagehand.
            For Each m In cue.Children
                If m.Stagehand Is selectedStagehand Then Return m
            Next

            ' No stagehand selected, or none with a movement in this cue, gives Nothing, which
            ' shows an empty panel.
            Return Nothing
        End Function

        Public Function ConvertBack(value As Object, targetTypes() As System.Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object() Implements IMultiValueConverter.ConvertBack
            Dim mvnt As OldMovement = CType(value, OldMovement)
            ' Write-back returns a one-element array, the movement's stagehand, which goes to the
            ' first binding; choosing a movement thereby selects its stagehand.
            Return {mvnt.Stagehand}
        End Function

    End Class

    ''' <summary>
    ''' Radio-button converter: a button is checked when the bound input link number equals the
    ''' number in its ConverterParameter.
    ''' </summary>
    Public Class FxInputLinkToCheckedConverter
        Implements IValueConverter

        Public Function Convert(value As Object, targetType As System.Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object Implements IValueConverter.Convert
            Dim v As Integer = CType(value, Integer)
            Dim p As Integer = CType(parameter, Integer)

            ' For example, link 3 checks only the button whose parameter is "3"; every other
            ' button is unchecked.
            If v = p Then Return True
            Return False
        End Function

        Public Function ConvertBack(value As Object, targetType As System.Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object Implements IValueConverter.ConvertBack
            Dim b As Boolean = CType(value, Boolean)
            Dim i As Integer = CType(parameter, Integer)

            ' Checking a button writes its parameter to the source. Unchecking returns Nothing,
            ' which is null as an Object.
            If b Then Return i
            Return Nothing
        End Function
    End Class

    Public Class FxSwitchStateToBrushConverter
        Implements IValueConverter

        Public Function Convert(value As Object, targetType As System.Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object Implements IValueConverter.Convert
            ' Clear shows Crimson and Activated shows ForestGreen. Any other state, including
            ' Unknown, shows DarkGray, and each call makes a new brush.
            Dim state As Stagehand.SwitchState = CType(value, Stagehand.SwitchState)

            Select Case state
                Case Stagehand.SwitchState.Clear
                    Return New Media.SolidColorBrush(Media.Colors.Crimson)
                Case Stagehand.SwitchState.Activated
                    Return New Media.SolidColorBrush(Media.Colors.ForestGreen)
                Case Else
                    Return New Media.SolidColorBrush(Media.Colors.DarkGray)
            End Select
        End Function

        Public Function ConvertBack(value As Object, targetType As System.Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object Implements IValueConverter.ConvertBack
            Throw New NotImplementedException()
        End Function
    End Class

    Public Class FxOutputInMovementToBooleanConverter
        Implements IValueConverter

        Public Function Convert(value As Object, targetType As System.Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object Implements IValueConverter.Convert
            ' The switch state arrives as its integer value and is compared with the enum
            ' numerically.
            Dim v As Integer = CType(value, Integer)
            ' Any state other than Unknown counts as part of the movement, Clear included.
            If v = Stagehand.SwitchState.Unknown Then
                Return False
            End If

            Return True
        End Function

        Public Function ConvertBack(value As Object, targetType As System.Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object Implements IValueConverter.ConvertBack
            Dim v As Boolean = CType(value, Boolean)
            ' Checking sets Activated and unchecking sets Unknown, so this converter never produces Clear.
            If v Then
                Return Stagehand.SwitchState.Activated
            End If

            Return Stagehand.SwitchState.Unknown
        End Function
    End Class

    ''' <summary>
    ''' Checked only when the output is Activated. Together with FxOutputOffConverter this drives an
    ''' On/Off pair, and Unknown leaves both unchecked.
    ''' </summary>
    Public Class FxOutputOnConverter
        Implements IValueConverter

        Public Function Convert(value As Object, targetType As System.Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object Implements IValueConverter.Convert
            Dim v As Integer = CType(value, Integer)
            If v = Stagehand.SwitchState.Activated Then
                Return True
            End If

            Return False
        End Function

        Public Function ConvertBack(value As Object, targetType As System.Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object Implements IValueConverter.ConvertBack
            Dim v As Boolean = CType(value, Boolean)
            ' Unchecking sets Clear rather than Unknown, so this pair of converters never produces
            ' Unknown.
            If v Then
                Return Stagehand.SwitchState.Activated
            End If

            ' This agrees with FxOutputOffConverter, which writes Clear when Off is checked, so
            ' toggling the pair sends the same value from both sides.
            Return Stagehand.SwitchState.Clear
        End Function
    End Class

    ''' <summary>
    ''' Checked only when the output is Clear, mirroring FxOutputOnConverter.
    ''' </summary>
    Public Class FxOutputOffConverter
        Implements IValueConverter

        Public Function Convert(value As Object, targetType As System.Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object Implements IValueConverter.Convert
            Dim v As Integer = CType(value, Integer)
            If v = Stagehand.SwitchState.Clear Then
                Return True
            End If

            Return False
        End Function

        Public Function ConvertBack(value As Object, targetType As System.Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object Implements IValueConverter.ConvertBack
            Dim v As Boolean = CType(value, Boolean)
            If v Then
                Return Stagehand.SwitchState.Clear
            End If

            ' Unchecking Off writes Activated, the same value that checking On writes, so the
            ' pair's write-backs never disagree.
            Return Stagehand.SwitchState.Activated
        End Function
    End Class

    Public Class MovementStatusToBackgroundBrushConverter
        Implements IValueConverter

        ''' <summary>
        ''' The Object = enum comparison is late-bound. A null or a different value falls to White.
        ''' </summary>
        Public Function Convert(value As Object, targetType As System.Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object Implements IValueConverter.Convert
            ' Only a loaded (on-deck) movement greys the row; every other movement state is white.
            If value = Persistence.V2.Models.MovementStateEnum.loaded Then
                Return Media.Brushes.LightGray
            Else
                Return Media.Brushes.White
            End If
        End Function

        Public Function ConvertBack(value As Object, targetType As System.Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object Implements IValueConverter.ConvertBack
            Throw New NotImplementedException()
        End Function
    End Class

    ''' <summary>
    ''' Builds the window title from the file name and an unsaved flag, in that order.
    ''' </summary>
    Public Class FileNameToTitleConverter
        Implements IMultiValueConverter

        Public Function Convert(values() As Object, targetType As System.Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object Implements IMultiValueConverter.Convert
            Dim filename As String = CType(values(0), String)
            Dim unsaved As Boolean = CType(values(1), Boolean)

            ' For example, "show1" with unsaved True gives "Spikemark show1 *". A null file name
            ' concatenates as empty, giving "Spikemark  *".
            If unsaved Then
                Return "Spikemark " + filename + " *"
            Else
                Return "Spikemark " + filename
            End If
        End Function

        Public Function ConvertBack(value As System.Object, targetTypes() As System.Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object() Implements IMultiValueConverter.ConvertBack
            Throw New NotImplementedException
        End Function
    End Class

    ''' <summary>
    ''' Gives the short label "#" plus the movement ID shown on a movement row.
    ''' </summary>
    Public Class MovementToStringConverter
        Implements IValueConverter

        Public Function Convert(value As Object, targetType As System.Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object Implements IValueConverter.Convert
            If Not TypeOf value Is OldMovement Then
                Return ""
            End If

            Dim movement As OldMovement = CType(value, OldMovement)

            ' The ID is formatted with the current culture, so ID 12 gives "#12" and a fractional
            ' ID uses the local decimal mark.
            Dim IDstring As String = movement.ID.ToString()
            ' Double.MaxValue and Double.MinValue are compared exactly. Either one shows " MTP"
            ' instead of a number, giving "# MTP" with a space after the mark.
            If movement.ID.Equals(Double.MaxValue) Or movement.ID.Equals(Double.MinValue) Then
                IDstring = " MTP"
            End If

            Return "#" & IDstring
        End Function

        Public Function ConvertBack(value As Object, targetType As System.Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object Implements IValueConverter.ConvertBack
            Throw New NotImplementedException
        End Function
    End Class

    ''' <summary>
    ''' Reports whether a wagon type is Turntable or Periaktos, typically to show rotation controls;
    ''' every other type gives False.
    ''' </summary>
    Public Class IsTurntableOrPeriaktosConverter
        Implements IValueConverter
        Public Function Convert(value As Object, targetType As System.Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object Implements IValueConverter.Convert
            Dim wagonTypeOption As WagonType = CType(value, WagonType)
            Select Case wagonTypeOption
                Case WagonType.Periaktos, WagonType.Turntable
                    Return True
                Case Else
                    Return False
            End Select
        End Function

        Public Function ConvertBack(value As Object, targetType As System.Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object Implements IValueConverter.ConvertBack
            Throw New NotImplementedException
        End Function

    End Class
    Public Class NullToVisibilityConverter
        Implements IValueConverter

        Public Function Convert(value As Object, targetType As System.Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object Implements IValueConverter.Convert
            ' Hidden keeps the element's layout space while it is invisible, so surrounding
            ' controls do not shift when the value becomes null.
            If value Is Nothing Then Return Visibility.Hidden
            Return Visibility.Visible
        End Function

        Public Function ConvertBack(value As Object, targetType As System.Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object Implements IValueConverter.ConvertBack
            Throw New NotImplementedException
        End Function
    End Class
End Namespace
