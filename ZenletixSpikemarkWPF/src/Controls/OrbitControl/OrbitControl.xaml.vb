' Hosts the orbit cube in a 3D viewport and turns yaw and pitch values into a camera rotation. The
' preset view methods, mouse dragging and face clicks raised by the cube all set Yaw and Pitch and
' then call Rotate. Rotate publishes a new CameraTransform through PropertyChanged. A drag runs
' from BeginOrbit through repeated DoOrbit calls to EndOrbit, and these share the mouse flags and
' the screen center. While IsViewLocked is set, drags end and every preset returns without
' changing the view.
Imports System.Windows.Media.Media3D
Imports System.Windows.Markup
Imports System.Windows.Input
Imports System.Runtime.CompilerServices
Imports System.Windows
Imports System.ComponentModel
Imports Zenletix.SpikemarkWPF.Controls.DragDropListView

Namespace Controls.OrbitControl
Partial Public Class OrbitControl
    Implements INotifyPropertyChanged

    Private _orbitModel As OrbitCubeModel

    ''' <summary>
    ''' _mouseDown marks a press made while unlocked; _mouseMove marks that the drag's first move
    ''' has already captured the center and hidden the cursor.
    ''' </summary>
    Private _mouseDown As Boolean
    Private _mouseMove As Boolean = False
    Private _centerOfViewport As Point

    Private _cameraTransform As Media3D.Transform3DGroup
    Public Property CameraTransform As Media3D.Transform3DGroup
        Get
            Return _cameraTransform
        End Get
        Set(ByVal value As Media3D.Transform3DGroup)
            _cameraTransform = value
            NotifyPropertyChanged("CameraTransform")
        End Set
    End Property

    ''' <summary>
    ''' Yaw and Pitch are in thirds of a degree (see Rotate) and have no range limit; setting them
    ''' raises no notification, so Rotate must be called to show a change.
    ''' </summary>
    Private _Yaw As Double
    Public Property Yaw As Double
        Get
            Return _Yaw
        End Get
        Set(ByVal value As Double)
            _Yaw = value
        End Set
    End Property

    Private _Pitch As Double
    Public Property Pitch As Double
        Get
            Return _Pitch
        End Get
        Set(ByVal value As Double)
            _Pitch = value
        End Set
    End Property

    Private _isViewLocked As Boolean
    Public Property IsViewLocked As Boolean
        Get
            Return _isViewLocked
        End Get
        Set(ByVal value As Boolean)
            ' Skipping an unchanged value avoids duplicate notifications; locking also ends any
            ' drag in progress so the cursor comes back.
            If _isViewLocked = value Then
                Return
            End If

            _isViewLocked = value

            If _isViewLocked = True Then
                EndOrbit()
            End If

            NotifyPropertyChanged("IsViewLocked")
            ' AreControlsUnlocked is derived from this flag, so it has to be notified as well.
            NotifyPropertyChanged("AreControlsUnlocked")
        End Set
    End Property

    Public ReadOnly Property AreControlsUnlocked As Boolean
        Get
            Return IsViewLocked = False
        End Get
    End Property

    Public Sub New()
        InitializeComponent()

        _orbitModel = New OrbitCubeModel()
        Me.Viewport.Children.Add(_orbitModel)

        ' Being its own DataContext lets bindings resolve CameraTransform and the lock properties
        ' on the control.
        Me.DataContext = Me

        SetIsometricView()

        AddHandler _orbitModel.OrbitToFace, AddressOf HandleOrbitToFace
    End Sub

    Public Sub SetIsometricView()

        If IsViewLocked Then
            Return
        End If

        ' Rotate turns 130 and -100 into about 43.3 and -33.3 degrees.
        Yaw = 130
        Pitch = -100

        Rotate()

    End Sub

    Public Sub SetFrontView()

        If IsViewLocked Then
            Return
        End If

        Yaw = 0
        Pitch = 0

        Rotate()
    End Sub

    Public Sub SetLeftView()

        If IsViewLocked Then
            Return
        End If

        ' Presets use multiples of 270 so that Rotate turns them into 90 degree steps: 270 becomes
        ' 90 degrees, -270 becomes -90 and -540 becomes -180.
        Yaw = 270
        Pitch = 0

        Rotate()

    End Sub

    Public Sub SetRightView()

        If IsViewLocked Then
            Return
        End If

        Yaw = -270
        Pitch = 0

        Rotate()

    End Sub

    Public Sub SetBackView()

        If IsViewLocked Then
            Return
        End If

        Yaw = -540
        Pitch = 0

        Rotate()

    End Sub

    Public Sub SetTopView()

        If IsViewLocked Then
            Return
        End If

        Yaw = 0
        Pitch = -270

        Rotate()

    End Sub

    Public Sub SetBottomView()

        If IsViewLocked Then
            Return
        End If

        Yaw = 0
        Pitch = 270

        Rotate()

    End Sub

    Private Sub Orbit_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs)
        BeginOrbit()
    End Sub

    Private Sub Orbit_MouseMove(ByVal sender As Object, ByVal e As System.Windows.Input.MouseEventArgs)
        DoOrbit()
    End Sub

    Private Sub Orbit_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs)
        EndOrbit()
    End Sub

    Private Sub Orbit_MouseLeave(ByVal sender As Object, ByVal e As System.Windows.Input.MouseEventArgs)
        EndOrbit()
    End Sub

    Private Sub BeginOrbit()
        ' A press while locked is ignored, so no drag starts.
        If IsViewLocked Then
            Return
        End If

        _mouseDown = True
    End Sub

    Private Sub DoOrbit()

        If IsViewLocked Then
            ' Locking during a drag ends it on the next move instead of rotating further.
            EndOrbit()
            Return
        End If

        If Not _mouseDown Then
            Return
        End If

        ' Only the first move of a drag computes the viewport center in screen coordinates for
        ' MouseUtilities.SetPosition and hides the cursor; EndOrbit clears the flag for the next
        ' drag.
        If Not _mouseMove Then
            _centerOfViewport = Me.Viewport.PointToScreen(New Point(Me.Viewport.ActualWidth / 2, Me.Viewport.ActualHeight / 2))
            MouseUtilities.SetPosition(_centerOfViewport)
            Me.Cursor = Input.Cursors.None
        End If

        _mouseMove = True

        Dim currentPoint = Mouse.GetPosition(Me.Viewport)
        ' The offset is measured from the viewport center, with Y inverted so upward movement is
        ' positive. Example: in a 200 x 200 viewport a pointer at (110, 95) gives (10, 5), adding
        ' 10 to Yaw and 5 to Pitch, about 3.3 and 1.7 degrees.
        Dim delta = New Point(currentPoint.X - Me.Viewport.ActualWidth / 2, Me.Viewport.ActualHeight / 2 - currentPoint.Y)

        Yaw = Yaw + delta.X
        Pitch = Pitch + delta.Y

        Rotate()

        ' The center is passed again after every move, so each later offset is taken against the
        ' same point.
        MouseUtilities.SetPosition(_centerOfViewport)
    End Sub

    ''' <summary>
    ''' Release, leaving the control and locking all call this, so any of them ends the drag and
    ''' brings back the arrow cursor.
    ''' </summary>
    Private Sub EndOrbit()
        _mouseDown = False
        _mouseMove = False
        Me.Cursor = Cursors.Arrow
    End Sub

    Public Sub Rotate()

        ' Angles are divided by 3 and passed to Quaternion as degrees. Because the axis vectors
        ' are negated, yaw turns about -Y and pitch about +X. Pitch is the first child, so it is
        ' applied before yaw.
        Dim yawDivisor As Double = Me.Yaw / 3
        Dim v3d As New Vector3D(0, 1, 0)
        Dim q As New Quaternion(-v3d, yawDivisor)
        Dim qr As New QuaternionRotation3D(q)
        Dim r As New RotateTransform3D(qr)

        Dim pitchDivisor As Double = Me.Pitch / 3
        Dim pitchV3d As New Vector3D(-1, 0, 0)
        Dim pitchQ As New Quaternion(-pitchV3d, pitchDivisor)
        Dim pitchQr As New QuaternionRotation3D(pitchQ)
        Dim pitchR As New RotateTransform3D(pitchQr)

        Dim t As New Media3D.Transform3DGroup()
        t.Children.Add(pitchR)
        t.Children.Add(r)

        Me.CameraTransform = t
    End Sub

    ''' <summary>
    ''' Face clicks go through the same preset methods, so a locked view ignores them as well.
    ''' </summary>
    Private Sub HandleOrbitToFace(ByVal sender As Object, ByVal face As OrbitalFace)
        If face = OrbitalFace.Top Then
            SetTopView()
        End If

        If face = OrbitalFace.Bottom Then
            SetBottomView()
        End If

        If face = OrbitalFace.Left Then
            SetLeftView()
        End If

        If face = OrbitalFace.Right Then
            SetRightView()
        End If

        If face = OrbitalFace.Front Then
            SetFrontView()
        End If

        If face = OrbitalFace.Back Then
            SetBackView()
        End If
    End Sub

    Private Sub HomeClicked(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs)
        SetIsometricView()
    End Sub

    Private Sub MnuTopClicked(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        SetTopView()
    End Sub

    Private Sub MnuBottomClicked(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        SetBottomView()
    End Sub

    Private Sub MnuLeftClicked(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        SetLeftView()
    End Sub

    Private Sub MnuRightClicked(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        SetRightView()
    End Sub

    Private Sub MnuFrontClicked(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        SetFrontView()
    End Sub

    Private Sub MnuBackClicked(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        SetBackView()
    End Sub

    Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' CallerMemberName would fill in the caller's name, but the setters here pass their names
    ''' explicitly.
    ''' </summary>
    Protected Sub NotifyPropertyChanged(<Runtime.CompilerServices.CallerMemberName> Optional ByVal propertyName As String = "")
        RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(propertyName))
    End Sub

    Private Sub MnuLockClicked(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        ' Toggling through the property runs its setter, which ends any drag and notifies both
        ' lock properties.
        Me.IsViewLocked = Not Me.IsViewLocked
    End Sub

End Class
End Namespace
