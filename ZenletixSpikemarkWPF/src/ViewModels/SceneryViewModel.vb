' Wraps a Scenery model for WPF binding, exposing its wagon style, sizes, origins and orientations
' as bindable properties, along with a Motor reference, an opacity and a material editor control
' that depends on the style. Setters write straight through to the Scenery and raise no
' notification themselves. Changes come back through the Scenery's PropertyChanged event, which
' HandleBackingSceneryPropertyChanged maps onto this view model's property names, including
' derived ones. Most numeric properties are strings: text that is not a plain number is passed to
' EquationSolver, and a NaN result leaves the model unchanged. The material view model must exist
' before SetMaterialControl runs, because the control is built around it and is rebuilt whenever
' the style or the material changes.
Imports System.ComponentModel
Imports Zenletix.SpikemarkCore
Imports Zenletix.SpikemarkCore.Auth.Aspects
Imports Zenletix.SpikemarkWPF.ViewModels.Stagehands
Imports Zenletix.SpikemarkWPF.ViewModels.Visuals


Namespace ViewModels
Public Class SceneryViewModel
    Inherits BaseViewModel


    ''' <summary>
    ''' The model that the bound properties read and write. It is assigned once in the constructor,
    ''' and its PropertyChanged event is the only source of notifications for the model-backed
    ''' properties.
    ''' </summary>
    Private ReadOnly _backingScenery As Scenery
    Private _Motor As MotorVM
    ''' <summary>
    ''' Held only in this view model, never written to Scenery, and starts fully visible.
    ''' </summary>
    Private _opacity As Double = VISIBLE_OPACITY

    ''' <summary>
    ''' Both values lie inside the 0 to 1 range that the Opacity setter accepts. The hidden value is
    ''' faint rather than zero.
    ''' </summary>
    Public Shared ReadOnly VISIBLE_OPACITY As Double = 1.0
    Public Shared ReadOnly HIDDEN_OPACITY As Double = 0.1


#Region " Constructors"

    Public Sub New(ByVal motor As MotorVM,
                   ByVal scenery As Scenery)
        MyBase.New()

        _Motor = motor
        _backingScenery = scenery

        ' Must be created before SetMaterialControl, which casts MaterialVm to WagonMaterialVM for
        ' the winch style. The field is assigned directly here, so no MaterialVm notification is
        ' raised during construction.
        _materialVm = New WagonMaterialVM(_backingScenery.SceneryMaterial)
        SetMaterialControl()

        ' Subscribed last so model events are relayed only once the view model is fully built. A
        ' write through any setter reaches bound views only if Scenery raises PropertyChanged for
        ' it, which this handler then relays.
        AddHandler _backingScenery.PropertyChanged, AddressOf HandleBackingSceneryPropertyChanged
    End Sub

#End Region


    Public ReadOnly Property Motor() As MotorVM
        Get
            Return _Motor
        End Get
    End Property


    Public Property WagonStyle() As WagonType
        Get
            Return _backingScenery.WagonStyle
        End Get
        <AuthorizationAspect(PermissionName:="Wagon Style")>
        Set(value As WagonType)
            ' Skips the model write when the value is unchanged. A real change comes back through
            ' HandleBackingSceneryPropertyChanged, which rebuilds the material control and
            ' refreshes the properties derived from the style.
            If _backingScenery.WagonStyle <> value Then
                _backingScenery.WagonStyle = value
            End If
        End Set
    End Property

    Public Property PeriaktosSides() As Int32
        Get
            Return _backingScenery.PeriaktosSides
        End Get
        <AuthorizationAspect(PermissionName:="Periaktos Sides")>
        Set(value As Int32)
            If _backingScenery.PeriaktosSides <> value Then
                _backingScenery.PeriaktosSides = value
            End If
        End Set
    End Property

    Public Property WagonRotationClockwise() As Boolean
        Get
            Return _backingScenery.WagonRotationClockwise
        End Get
        <AuthorizationAspect(PermissionName:="Wagon Rotation Clockwise")>
        Set(value As Boolean)
            If _backingScenery.WagonRotationClockwise <> value Then
                _backingScenery.WagonRotationClockwise = value
            End If
        End Set
    End Property

    Public Property WagonSizeX() As String
        Get
            ' The getter shows the model value through Doubles.TwoDecimalDouble. The setter
            ' accepts either a plain number or an expression.
            Return Doubles.TwoDecimalDouble(_backingScenery.WagonSizeX)
        End Get
        <AuthorizationAspect(PermissionName:="Wagon Size X")>
        Set(value As String)
            Dim val As Double
            ' Plain numbers go through Double.TryParse under the current culture, so "12.5" is
            ' stored directly. Text that TryParse rejects goes to EquationSolver. A NaN result
            ' returns early, and the model keeps its previous value with no notification.
            If Double.TryParse(value, val) = False Then
                val = EquationSolver.EquationSolver.Solve(value)
                If (Double.IsNaN(val)) Then
                    Return
                End If
            End If
            _backingScenery.WagonSizeX = val
        End Set
    End Property

    Public Property WagonSizeY() As String
        Get
            ' Same parse-or-solve rule as WagonSizeX. There is no equality check, so every
            ' accepted value is written to the model.
            Return Doubles.TwoDecimalDouble(_backingScenery.WagonSizeY)
        End Get
        <AuthorizationAspect(PermissionName:="Wagon Size Y")>
        Set(value As String)
            Dim val As Double
            If Double.TryParse(value, val) = False Then
                val = EquationSolver.EquationSolver.Solve(value)
                If (Double.IsNaN(val)) Then
                    Return
                End If
            End If
            _backingScenery.WagonSizeY = val
        End Set
    End Property

    Public Property WagonSizeZ() As String
        Get
            Return Doubles.TwoDecimalDouble(_backingScenery.WagonSizeZ)
        End Get
        <AuthorizationAspect(PermissionName:="Wagon Size Z")>
        Set(value As String)
            Dim val As Double
            If Double.TryParse(value, val) = False Then
                val = EquationSolver.EquationSolver.Solve(value)
                If Double.IsNaN(val) Then
                    Return
                End If
            End If
            _backingScenery.WagonSizeZ = val
        End Set
    End Property

    Public Property WagonOriginX() As String
        Get
            ' Origin X and Y follow the same parse-or-solve rule. Origin Z is exposed twice below:
            ' raw, and sign-flipped for display.
            Return Doubles.TwoDecimalDouble(_backingScenery.WagonOriginX)
        End Get
        <AuthorizationAspect(PermissionName:="Wagon Origin X")>
        Set(value As String)
            Dim val As Double
            If Double.TryParse(value, val) = False Then
                val = EquationSolver.EquationSolver.Solve(value)
                If Double.IsNaN(val) Then
                    Return
                End If
            End If
            _backingScenery.WagonOriginX = val
        End Set
    End Property

    Public Property WagonOriginY() As String
        Get
            Return Doubles.TwoDecimalDouble(_backingScenery.WagonOriginY)
        End Get
        <AuthorizationAspect(PermissionName:="Wagon Origin Y")>
        Set(value As String)
            Dim val As Double
            If Double.TryParse(value, val) = False Then
                val = EquationSolver.EquationSolver.Solve(value)
                If Double.IsNaN(val) Then
                    Return
                End If
            End If
            _backingScenery.WagonOriginY = val
        End Set
    End Property

    ''' <summary>
    ''' Raw model value with no parsing, formatting or equality check before writing. DisplayOriginZ
    ''' presents the same stored value with its sign flipped.
    ''' </summary>
    Public Property WagonOriginZ() As Double
        Get
            Return _backingScenery.WagonOriginZ
        End Get
        <AuthorizationAspect(PermissionName:="Wagon Origin Z")>
        Set(value As Double)
            _backingScenery.WagonOriginZ = value
        End Set
    End Property

    Public Property DisplayOriginZ() As String
        Get
            ' The displayed Z has the opposite sign to the stored one. A model value of -3 shows
            ' as "3", and typing 3 stores -3.
            Return Doubles.TwoDecimalDouble(_backingScenery.WagonOriginZ * -1.0)
        End Get
        <AuthorizationAspect(PermissionName:="Wagon Origin Z")>
        Set(value As String)
            Dim val As Double
            If Double.TryParse(value, val) = False Then
                val = EquationSolver.EquationSolver.Solve(value)
                If (Double.IsNaN(val)) Then
                    Return
                End If
            End If
            ' Negates again on the way in, so a value read from DisplayOriginZ and written back
            ' leaves the model unchanged. This setter shares the "Wagon Origin Z" permission name
            ' with WagonOriginZ.
            _backingScenery.WagonOriginZ = val * -1.0
        End Set
    End Property

    Public Property WagonOrientationX() As String
        Get
            ' Orientation X, Y and Z use the same string parse-or-solve handling as the size
            ' properties.
            Return Doubles.TwoDecimalDouble(_backingScenery.WagonOrientationX)
        End Get
        <AuthorizationAspect(PermissionName:="Wagon Orientation X")>
        Set(value As String)
            Dim val As Double
            If Double.TryParse(value, val) = False Then
                val = EquationSolver.EquationSolver.Solve(value)
                If (Double.IsNaN(val)) Then
                    Return
                End If
            End If
            _backingScenery.WagonOrientationX = val
        End Set
    End Property

    Public Property WagonOrientationY() As String
        Get
            Return Doubles.TwoDecimalDouble(_backingScenery.WagonOrientationY)
        End Get
        <AuthorizationAspect(PermissionName:="Wagon Orientation Y")>
        Set(value As String)
            Dim val As Double
            If Double.TryParse(value, val) = False Then
                val = EquationSolver.EquationSolver.Solve(value)
                If (Double.IsNaN(val)) Then
                    Return
                End If
            End If
            _backingScenery.WagonOrientationY = val
        End Set
    End Property

    Public Property WagonOrientationZ() As String
        Get
            Return Doubles.TwoDecimalDouble(_backingScenery.WagonOrientationZ)
        End Get
        <AuthorizationAspect(PermissionName:="Wagon Orientation Z")>
        Set(value As String)
            Dim val As Double
            If Double.TryParse(value, val) = False Then
                val = EquationSolver.EquationSolver.Solve(value)
                If (Double.IsNaN(val)) Then
                    Return
                End If
            End If
            _backingScenery.WagonOrientationZ = val
        End Set
    End Property

    ''' <summary>
    ''' Track orientation properties are Double-typed. They carry the same permission names as the
    ''' wagon orientation property for the same axis.
    ''' </summary>
    Public Property TrackOrientationX() As Double
        Get
            Return Doubles.TwoDecimalDouble(_backingScenery.TrackOrientationX)
        End Get
        <AuthorizationAspect(PermissionName:="Wagon Orientation X")>
        Set(value As Double)
            Dim val As Double
            If Double.TryParse(value, val) = False Then
                val = EquationSolver.EquationSolver.Solve(value)
                If (Double.IsNaN(val)) Then
                    Return
                End If
            End If
            _backingScenery.TrackOrientationX = val
        End Set
    End Property

    Public Property TrackOrientationY() As Double
        Get
            Return Doubles.TwoDecimalDouble(_backingScenery.TrackOrientationY)
        End Get
        <AuthorizationAspect(PermissionName:="Wagon Orientation Y")>
        Set(value As Double)
            Dim val As Double
            If Double.TryParse(value, val) = False Then
                val = EquationSolver.EquationSolver.Solve(value)
                If (Double.IsNaN(val)) Then
                    Return
                End If
            End If
            _backingScenery.TrackOrientationY = val
        End Set
    End Property

    Public Property TrackOrientationZ() As Double
        Get
            Return Doubles.TwoDecimalDouble(_backingScenery.TrackOrientationZ)
        End Get
        <AuthorizationAspect(PermissionName:="Wagon Orientation Z")>
        Set(value As Double)
            Dim val As Double
            If Double.TryParse(value, val) = False Then
                val = EquationSolver.EquationSolver.Solve(value)
                If (Double.IsNaN(val)) Then
                    Return
                End If
            End If
            _backingScenery.TrackOrientationZ = val
        End Set
    End Property


    Public Property Opacity() As Double
        Get
            Return _opacity
        End Get
        Set(Value As Double)
            ' Ignores changes within the 0.001 tolerance passed to Doubles.AreEqual, and any value
            ' outside 0 to 1. Out-of-range input is dropped rather than clamped, so 1.5 leaves the
            ' opacity as it was.
            If Not Zenletix.SpikemarkCore.Doubles.AreEqual(_opacity, Value, 0.001) Then
                If (Value <= 1) AndAlso (Value >= 0) Then
                    _opacity = Value
                    NotifyPropertyChanged("Opacity")
                End If
            End If
        End Set
    End Property

    ''' <summary>
    ''' Derived from WagonStyle. Its notification is raised by OnWagonStyleUpdated, not here.
    ''' </summary>
    Public ReadOnly Property IsTurntable() As Boolean
        Get
            Return WagonStyle = WagonType.Turntable
        End Get
    End Property

    Public ReadOnly Property IsPeriaktos() As Boolean
        Get
            Return WagonStyle = WagonType.Periaktos
        End Get
    End Property

    ''' <summary>
    ''' Collapsed rather than Hidden, so the periaktos-only fields take no layout space for other
    ''' styles.
    ''' </summary>
    Public ReadOnly Property IsPeriaktosPropertiesVisible() As Windows.Visibility
        Get
            If IsPeriaktos Then
                Return Windows.Visibility.Visible
            End If

            Return Windows.Visibility.Collapsed
        End Get
    End Property

    Public ReadOnly Property IsRotatingAccessPropertiesVisible() As Windows.Visibility
        Get
            ' Visible for both periaktos and turntable styles, and collapsed for every other
            ' WagonType.
            If IsPeriaktos Then
                Return Windows.Visibility.Visible
            ElseIf IsTurntable Then
                Return Windows.Visibility.Visible
            End If

            Return Windows.Visibility.Collapsed
        End Get
    End Property

    ''' <summary>
    ''' Read-only to bindings. Only SetMaterialControl replaces it, and it raises the notification
    ''' itself.
    ''' </summary>
    Public ReadOnly Property SceneryMaterialControl() As Windows.Controls.UserControl
        Get
            Return _sceneryMaterialControl
        End Get
    End Property
    Private _sceneryMaterialControl As Windows.Controls.UserControl = New CustomMaterialUnavailableControl

    Public Property MaterialVm() As IMaterialData
        Get
            Return _materialVm
        End Get
        Set(value As IMaterialData)
            ' Compares by reference, so assigning a new WagonMaterialVM always notifies, even if
            ' it wraps the same material.
            If (_materialVm Is value) = False Then
                _materialVm = value
                NotifyPropertyChanged("MaterialVm")
            End If
        End Set
    End Property
    Private _materialVm As IMaterialData


    ''' <summary>
    ''' Translates the model's property names into this view model's names. Most map one to one.
    ''' WagonStyle fans out through OnWagonStyleUpdated, WagonOriginZ also refreshes DisplayOriginZ,
    ''' and SceneryMaterial replaces the material view model. Each name is tested separately, and
    ''' names not listed are ignored.
    ''' </summary>
    Private Sub HandleBackingSceneryPropertyChanged(ByVal sender As Object, ByVal e As PropertyChangedEventArgs)
        If e.PropertyName = "WagonStyle" Then
            OnWagonStyleUpdated()
        End If
        If e.PropertyName = "PeriaktosSides" Then
            NotifyPropertyChanged("PeriaktosSides")
        End If

        If e.PropertyName = "WagonRotationClockwise" Then
            NotifyPropertyChanged("WagonRotationClockwise")
        End If

        If e.PropertyName = "WagonSizeX" Then
            NotifyPropertyChanged("WagonSizeX")
        End If

        If e.PropertyName = "WagonSizeY" Then
            NotifyPropertyChanged("WagonSizeY")
        End If

        If e.PropertyName = "WagonSizeZ" Then
            NotifyPropertyChanged("WagonSizeZ")
        End If

        If e.PropertyName = "WagonOriginX" Then
            NotifyPropertyChanged("WagonOriginX")
        End If

        If e.PropertyName = "WagonOriginY" Then
            NotifyPropertyChanged("WagonOriginY")
        End If

        If e.PropertyName = "WagonOriginZ" Then
            NotifyPropertyChanged("WagonOriginZ")
        End If
        ' DisplayOriginZ is computed from the same stored value, so it has to be refreshed
        ' together with WagonOriginZ.
        If e.PropertyName = "WagonOriginZ" Then
            NotifyPropertyChanged("DisplayOriginZ")
        End If

        If e.PropertyName = "WagonOrientationX" Then
            NotifyPropertyChanged("WagonOrientationX")
        End If

        If e.PropertyName = "WagonOrientationY" Then
            NotifyPropertyChanged("WagonOrientationY")
        End If

        If e.PropertyName = "WagonOrientationZ" Then
            NotifyPropertyChanged("WagonOrientationZ")
        End If

        ' Track orientation names are relayed unchanged, the same as the wagon ones.
        If e.PropertyName = "TrackOrientationX" Then
            NotifyPropertyChanged("TrackOrientationX")
        End If

        If e.PropertyName = "TrackOrientationY" Then
            NotifyPropertyChanged("TrackOrientationY")
        End If

        If e.PropertyName = "TrackOrientationZ" Then
            NotifyPropertyChanged("TrackOrientationZ")
        End If

        If e.PropertyName = "SceneryMaterial" Then
            'Update the bound VM with the new one
            MaterialVm = New WagonMaterialVM(_backingScenery.SceneryMaterial)
            ' Runs after MaterialVm is replaced, so a winch style's editor is built around the new
            ' material view model rather than the old one.
            SetMaterialControl()
        End If
    End Sub


    Private Sub OnWagonStyleUpdated()
        ' Rebuilds the material control first, since whether an editor exists depends on the
        ' style. Then it raises WagonStyle and every property computed from it, so the visibility
        ' bindings update together.
        SetMaterialControl()

        NotifyPropertyChanged("WagonStyle")
        NotifyPropertyChanged("IsPeriaktos")
        NotifyPropertyChanged("IsTurntable")

        NotifyPropertyChanged("IsPeriaktosPropertiesVisible")
        NotifyPropertyChanged("IsRotatingAccessPropertiesVisible")
    End Sub


    Private Sub SetMaterialControl()
        Select Case WagonStyle
            Case WagonType.winch
                ' Wraps the current MaterialVm in a new face control. The CType requires
                ' MaterialVm to hold a WagonMaterialVM, which both the constructor and the
                ' SceneryMaterial handler supply.
                _sceneryMaterialControl = New WagonSceneryFaceControl(CType(MaterialVm, WagonMaterialVM))
                Exit Select
            Case Else
                ' Only the winch (plain box) style gets a material editor. Every other style gets
                ' Nothing, which also replaces the initial control set by the field initializer.
                _sceneryMaterialControl = Nothing
                Exit Select
        End Select
        ' Raised on every branch, including the Nothing case, so bound hosts pick up the
        ' replacement or removal of the editor.
        NotifyPropertyChanged("SceneryMaterialControl")
    End Sub
End Class
End Namespace
