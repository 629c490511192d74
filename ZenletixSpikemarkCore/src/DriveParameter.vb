''' <summary>
''' One parameter of a drive. The drive holds it as a whole number in its own units; the user sees
''' that number times the conversion factor (for example a raw 6000 with factor 0.01 is 60.0 Hz).
''' Setting the value marks the parameter dirty.
''' </summary>
Public Class DriveParameter
    Inherits PersistableComponent

    ''' <summary>
    ''' Drive register of parameter Pr.0; Pr.0 to Pr.999 follow on from it.
    ''' </summary>
    Public Const FIRST_PARAM_REGISTER As Integer = 41000

    ''' <summary>
    ''' Drive register of parameter Pr.1000; Pr.1000 to Pr.1999 follow on from it.
    ''' </summary>
    Public Const FIRST_EXTENDED_PARAM_REGISTER As Integer = 45000

    Private ReadOnly _paramNumber As Integer
    Private ReadOnly _conversion As Double
    Private ReadOnly _maxValue As Double
    Private _userValue As Double

    ''' <summary>
    ''' A parameter read from and written to a fixed drive register.
    ''' </summary>
    ''' <param name="paramNumber">The register (or parameter number) it lives in.</param>
    ''' <param name="conversion">User units per drive unit.</param>
    ''' <param name="maxValue">The largest value, in user units, ever written to the drive.</param>
    ''' <param name="userValue">Starting value in user units.</param>
    Public Sub New(ByVal paramNumber As Integer, ByVal conversion As Double, ByVal maxValue As Double, ByVal userValue As Double)
        _paramNumber = paramNumber
        _conversion = conversion
        _maxValue = maxValue
        _userValue = userValue
    End Sub

    ''' <summary>
    ''' A parameter of a saved parameter set, named by its user parameter number (Pr.N) and with
    ''' no upper bound.
    ''' </summary>
    Public Sub New(ByVal scalingFactor As Double, ByVal paramNumber As Integer)
        Me.New(paramNumber, scalingFactor, Double.MaxValue, 0.0)
    End Sub

    Public ReadOnly Property ParamNumber As Integer
        Get
            Return _paramNumber
        End Get
    End Property

    ''' <summary>
    ''' The value in user units.
    ''' </summary>
    Public Property UserValue As Double
        Get
            Return _userValue
        End Get
        Set(ByVal value As Double)
            If value <> _userValue Then
                _userValue = value
                NotifyPropertyChanged("UserValue")
                NotifyPropertyChanged("RawDriveValue")
                IsDirty = True
            End If
        End Set
    End Property

    ''' <summary>
    ''' The value as the drive holds it. Setting it (from a read of the drive) sets UserValue.
    ''' </summary>
    Public Property RawDriveValue As Integer
        Get
            Return ConvertUserUnitToDriveUnit()
        End Get
        Set(ByVal value As Integer)
            UserValue = value * _conversion
        End Set
    End Property

    ''' <summary>
    ''' UserValue in drive units, rounded to a whole number and never above the maximum.
    ''' </summary>
    Public Function ConvertUserUnitToDriveUnit() As Integer
        Dim capped As Double = Math.Min(_userValue, _maxValue)
        If _conversion = 0 Then
            Return CInt(Math.Round(capped))
        End If
        Return CInt(Math.Round(capped / _conversion))
    End Function

    ''' <summary>
    ''' The drive register of user parameter Pr.ParamNumber.
    ''' </summary>
    Public Function ConvertUserParamNumberToDriveParam() As Integer
        If _paramNumber >= 1000 Then
            Return FIRST_EXTENDED_PARAM_REGISTER + (_paramNumber - 1000)
        End If
        Return FIRST_PARAM_REGISTER + _paramNumber
    End Function

End Class
