' Calibrates a motor's position scale: the user enters the distance a move covered, and the scale
' becomes raw encoder counts divided by that distance. The nested PositionScaleModel is the
' DataContext; it follows the selection manager's selected motor, or keeps the caller's motor when
' a motor group is selected. It listens to the motor's Position so Counts tracks the encoder, and
' each Counts or Distance change recomputes PositionScale. Release must run on close, and only Use
' Scale writes the scale back.
Imports System.ComponentModel
Imports System.Windows
Imports Zenletix.SpikemarkCore
Imports System.Runtime.CompilerServices
Imports Zenletix.SpikemarkWPF.ViewModels

Public Class PositionScaleDialog
  Public Sub New(ByVal motor As Motor, ByVal selectionManager As ViewModels.IStagehandSelectionManager)

    ' This call is required by the designer.
    InitializeComponent()

    ' Add any initialization after the InitializeComponent() call.
    If TypeOf selectionManager.SelectedStagehand.BackingStagehand Is MotorGroup Then
      ' For a motor group the caller's motor is used, and the model does not follow later
      ' selection changes.
      _model = New PositionScaleModel(motor)
      DataContext = _model
    Else
      _model = New PositionScaleModel(selectionManager)
      DataContext = _model
    End If
  End Sub

  Private _model As PositionScaleModel

  Protected Overrides Sub OnClosed(ByVal e As System.EventArgs)
    _model.Release()
    MyBase.OnClosed(e)
  End Sub


  Private Sub btnReset_OnClick(ByVal sender As Object, ByVal e As RoutedEventArgs)
    If _model.Motor IsNot Nothing Then
      _model.Motor.Position.Value = 0
    End If
  End Sub




  Private Sub btnCancel_OnClick(ByVal sender As Object, ByVal e As RoutedEventArgs)

    Me.Close()
  End Sub

  Private Sub btnUseScale_OnClick(ByVal sender As Object, ByVal e As RoutedEventArgs)
    If _model.Motor IsNot Nothing Then
      _model.Motor.Position.Scale = _model.PositionScale
    End If
    Me.Close()

  End Sub

  Public Class PositionScaleModel
    Inherits BaseComponent
    Private _selectionManager As IStagehandSelectionManager

    Public Sub New(ByVal StagehandSelectionManager As IStagehandSelectionManager)
      _selectionManager = StagehandSelectionManager
      AddHandler _selectionManager.PropertyChanged, AddressOf SelectionManagerChanged
      ' DirectCast throws if the selected stagehand is not backed by a Motor, so this constructor
      ' expects a motor to be selected.
      Motor = DirectCast(_selectionManager.SelectedStagehand.BackingStagehand, Motor)
    End Sub

    Public Sub New(ByVal m As Motor)
      Motor = m
    End Sub

    Friend Sub Release()
      If _selectionManager IsNot Nothing Then
        RemoveHandler _selectionManager.PropertyChanged, AddressOf SelectionManagerChanged
      End If
      If _motor IsNot Nothing Then
        RemoveHandler _motor.Position.PropertyChanged, AddressOf MotorPropChanged
      End If
    End Sub

    Private Sub SelectionManagerChanged(sender As Object, e As PropertyChangedEventArgs)
      ' Only a change of SelectedStagehand matters; a new selection that is not a motor leaves the
      ' current motor in place.
      If Not (e.PropertyName = "SelectedStagehand") Then
        Return
      End If
      If _selectionManager.SelectedStagehand Is Nothing Then
        Return
      End If

      Dim m As Motor = TryCast(_selectionManager.SelectedStagehand.BackingStagehand, Motor)

      If m IsNot Nothing Then
        Motor = m
      End If
    End Sub

    Private _motor As Motor

    Public Property Motor() As Motor
      Get
        Return _motor
      End Get
      Set(value As Motor)
        ' Reassigning the same motor returns early so its handler is not attached twice.
        If value Is _motor Then
          Return
        End If

        If _motor IsNot Nothing Then
          RemoveHandler _motor.Position.PropertyChanged, AddressOf MotorPropChanged
        End If

        _motor = value
        AddHandler _motor.Position.PropertyChanged, AddressOf MotorPropChanged

        NotifyPropertyChanged("Motor")

        ' Seeding Counts may already recompute the scale, but the motor's stored scale set next
        ' overrides it as the initial display.
        Counts = _motor.Position.RawEncoderValue
        PositionScale = _motor.Position.Scale
      End Set
    End Property

    Private Sub MotorPropChanged(sender As Object, e As PropertyChangedEventArgs)
      If e.PropertyName = "Value" Then
        Dim pos As Position = DirectCast(sender, Position)
        Counts = pos.RawEncoderValue
      End If
    End Sub

    Private _distance As Double = 0.0

    Public Property Distance() As Double
      Get
        Return _distance
      End Get
      Set(value As Double)
        If Math.Abs(value - _distance) > 0.0001 Then
          _distance = value
          NotifyPropertyChanged("Distance")
          RecalculatePositionScale()
        End If
      End Set
    End Property

    Private _distanceString As String = ""

    Private _convertedDistanceString As Double

    Public Property DistanceString() As String
      Get
        Return _distanceString
      End Get
      Set(value As String)
        ' Empty text and a lone decimal point are kept as partial input without changing Distance,
        ' so the user can type a value such as .5; unparsable text is dropped and the last good
        ' string remains.
        If (value = "" Or value = ".") Then
          _distanceString = value
          Return
        End If
        If Double.TryParse(value, _convertedDistanceString) Then
          _distanceString = value
          Distance = CDbl(Me.DistanceString)

        End If
      End Set
    End Property

    Private _positionScale As Double = 1.0

    Public Property PositionScale() As Double
      Get
        Return _positionScale
      End Get
      Set
        If Math.Abs(value - _positionScale) > 0.0001 Then
          _positionScale = value
          NotifyPropertyChanged("PositionScale")
        End If
      End Set
    End Property

    Private _position As Integer

    Public Property Counts() As Integer
      Get
        Return _position
      End Get
      Set(value As Integer)
        If value <> _position Then
          _position = value
          NotifyPropertyChanged("Counts")
          RecalculatePositionScale()
        End If
      End Set
    End Property

    Public Sub RecalculatePositionScale()
      ' Zero counts or a near-zero distance falls back to a scale of 1.0 instead of dividing by
      ' zero; for example 2000 counts over a distance of 4 gives a scale of 500.
      If Counts = 0 Then
        PositionScale = 1.0
        Return
      End If
      If Math.Abs(Distance - 0) < 0.00000001 Then
        PositionScale = 1.0
        Return
      End If
      PositionScale = Counts / Distance

    End Sub

  End Class

End Class
