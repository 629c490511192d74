' Collects two or three calibration points for a motor's load cell and turns them into a scale and
' an offset. Each point pairs a recorded raw reading with a weight the user types in. The Record
' buttons snapshot the load cell's current raw value into the matching point. The Save button
' builds the point list, passes it to LoadCell.CalculateScale, stores the resulting pair in
' NewScale and closes with a True dialog result. The caller reads NewScale only after ShowDialog
' returns True.
Imports System.ComponentModel 'used for INotifyPropertyChanged
Imports Zenletix.SpikemarkCore
Imports System.Windows

Class LoadCellScalingWizard
    Implements INotifyPropertyChanged

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    Private _motor As SpikemarkCore.Motor
    Private _NewScale As Tuple(Of Double, Double)
    ''' <summary>
    ''' Raw readings start at zero, so a point saved without being recorded pairs a raw value of 0
    ''' with its typed weight.
    ''' </summary>
    Private _rawWeightOne As Integer = 0
    Private _rawWeightTwo As Integer = 0
    Private _rawWeightThree As Integer = 0
    Private _shouldUseThreeVals As Boolean
    Private _UserWeight1 As Double
    Private _UserWeight2 As Double
    Private _UserWeight3 As Double

    Sub New(motor As Motor)
        InitializeComponent()

        _motor = motor
        ' A third calibration point is used only when the motor's hardware does not report support
        ' for asymmetric acceleration.
        _shouldUseThreeVals = Not _motor.HardwareInfo.SupportsAsymmetricAcceleration

        Me.DataContext = Me
    End Sub

    Property NewScale As Tuple(Of Double, Double)
        Get
            Return _NewScale
        End Get
        Set(value As Tuple(Of Double, Double))
            _NewScale = value
        End Set
    End Property

    Property RawWeightOne As Integer
        Get
            Return _rawWeightOne
        End Get
        Set(value As Integer)
            _rawWeightOne = value
            NotifyPropertyChanged("RawWeightOne")
        End Set
    End Property

    Property RawWeightTwo As Integer
        Get
            Return _rawWeightTwo
        End Get
        Set(value As Integer)
            _rawWeightTwo = value
            NotifyPropertyChanged("RawWeightTwo")
        End Set
    End Property

    Property RawWeightThree As Integer
        Get
            Return _rawWeightThree
        End Get
        Set(value As Integer)
            _rawWeightThree = value
            NotifyPropertyChanged("RawWeightThree")
        End Set
    End Property

    ''' <summary>
    ''' Hides the third point's controls whenever only two points are used. The flag is fixed after
    ''' construction, so this property raises no change notification.
    ''' </summary>
    Public ReadOnly Property ShowThirdValue As Visibility
        Get
            If _shouldUseThreeVals Then
                Return Visibility.Visible
            Else
                Return Visibility.Collapsed
            End If
        End Get
    End Property

    ''' <summary>
    ''' The user weights raise no notifications because they are only read at save time.
    ''' </summary>
    Property UserWeight1 As Double
        Get
            Return _UserWeight1
        End Get
        Set(value As Double)
            _UserWeight1 = value
        End Set
    End Property

    Property UserWeight2 As Double
        Get
            Return _UserWeight2
        End Get
        Set(value As Double)
            _UserWeight2 = value
        End Set
    End Property

    Property UserWeight3 As Double
        Get
            Return _UserWeight3
        End Get
        Set(value As Double)
            _UserWeight3 = value
        End Set
    End Property

    Private Sub RecordOne_Click(sender As Object, e As RoutedEventArgs)
        ' Captures the reading at the moment of the click; later raw-value changes do not update
        ' it.
        RawWeightOne = _motor.LoadCell.RawValue
    End Sub

    Private Sub RecordTwo_Click(sender As Object, e As RoutedEventArgs)
        RawWeightTwo = _motor.LoadCell.RawValue
    End Sub

    Private Sub RecordThree_Click(sender As Object, e As RoutedEventArgs)
        RawWeightThree = _motor.LoadCell.RawValue
    End Sub

    Private Sub NotifyPropertyChanged(ByVal propName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
    End Sub

    Private Sub SaveScale_Click(sender As Object, e As RoutedEventArgs)
        Dim tuple1 = New Tuple(Of Double, Double)(RawWeightOne, UserWeight1)
        Dim tuple2 = New Tuple(Of Double, Double)(RawWeightTwo, UserWeight2)
        Dim tupleList As List(Of Tuple(Of Double, Double))

        ' The list length follows the same flag as the visibility, so a typed third weight is
        ' ignored while its controls are hidden.
        If _shouldUseThreeVals Then
            Dim tuple3 = New Tuple(Of Double, Double)(RawWeightThree, UserWeight3)
            tupleList = New List(Of Tuple(Of Double, Double))({tuple1, tuple2, tuple3})
        Else
            tupleList = New List(Of Tuple(Of Double, Double))({tuple1, tuple2})
        End If

        ' The caller uses the first item of the result as the scaling factor and the second as the
        ' offset.
        NewScale = LoadCell.CalculateScale(tupleList)

        ' Setting DialogResult to True is what lets the caller apply NewScale.
        DialogResult = True
        Close()
    End Sub

End Class
