' Holds the five integer PID filter settings and clamps each one to a range that depends on the
' hardware's major version. A real change is logged, clears FilterLoaded, raises property-changed,
' marks the component dirty and then calls the injected reload delegate. The three constructor
' delegates are the class's only source of the hardware version, the reload action and the
' stagehand name. The integrator and derivative properties only store and notify.
Imports ZENLETIX.Logging

Public Class PIDTuning
    Inherits PersistableComponent

    ''' <summary>
    ''' Queried on every clamp, so a version change affects the next value set but does not re-clamp
    ''' values already stored.
    ''' </summary>
    Private ReadOnly _getMajorHardwareVersion As GetMajorHardwareVersion    'Retrieves a function to get the hardware version number.
    Private ReadOnly _loadPIDFilter As LoadPIDFilter      'Retrieves a function to reload the the PID filter to the Stifle-I4.
    Private ReadOnly _getStagehandName As GetStagehandName

#Region "PID Tuning Fields/Properties"

    Public Delegate Function GetMajorHardwareVersion() As Integer
    Public Delegate Sub LoadPIDFilter()
    Public Delegate Function GetStagehandName() As String

    ''' <summary>
    ''' Proportional gain starts at 1, while every other filter setting starts at 0.
    ''' </summary>
    Private _pGain As Integer = 1
    Public Property PGain() As Integer
        Get
            Return _pGain
        End Get
        Set(value As Integer)
            ' Compares the clamped value, not the raw one. For example, on version 5 with _pGain
            ' at 32767, setting 40000 clamps to 32767, so nothing is logged, marked dirty or
            ' reloaded. The log line still records the raw requested value.
            If ValidateFilterValue(value) <> _pGain Then
                Dim old = _pGain
                _pGain = ValidateFilterValue(value)
                ActivityLog.LogTrace(Me, $"Proportional gain changed from {old} to {_pGain} user wanted {value}")
                ' The reload delegate is called last, so by then the new value is stored,
                ' FilterLoaded is False and IsDirty is True.
                FilterLoaded = False
                NotifyPropertyChanged()
                IsDirty = True
                _loadPIDFilter()
            End If
        End Set
    End Property

    Private _dGain As Integer = 0
    Public Property DGain() As Integer
        Get
            Return _dGain
        End Get
        Set(value As Integer)
            ' Same clamp, log, flag and reload sequence as PGain. Keep these five setters in step
            ' when changing any of them.
            If ValidateFilterValue(value) <> _dGain Then
                Dim old = _dGain
                _dGain = ValidateFilterValue(value)
                ActivityLog.LogTrace(Me, $"Derivative gain changed from {old} to {_dGain} user wanted {value}")
                FilterLoaded = False
                NotifyPropertyChanged()
                IsDirty = True
                _loadPIDFilter()
            End If
        End Set

    End Property

    Private _iGain As Integer = 0
    Public Property IGain() As Integer
        Get
            Return _iGain
        End Get
        Set(value As Integer)
            If ValidateFilterValue(value) <> _iGain Then
                Dim old = _iGain
                _iGain = ValidateFilterValue(value)
                ActivityLog.LogTrace(Me, $"Integral gain changed from {old} to {_iGain} user wanted {value}")
                FilterLoaded = False
                NotifyPropertyChanged()
                IsDirty = True
                _loadPIDFilter()
            End If
        End Set
    End Property

    Private _dSampling As Integer = 0
    Public Property DSampling() As Integer
        Get
            Return _dSampling
        End Get
        Set(value As Integer)
            If ValidateFilterValue(value) <> _dSampling Then
                Dim old = _dSampling
                _dSampling = ValidateFilterValue(value)
                ActivityLog.LogTrace(Me, $"Derivative sampling changed from {old} to {_dSampling} user wanted {value}")
                FilterLoaded = False
                NotifyPropertyChanged()
                IsDirty = True
                _loadPIDFilter()
            End If
        End Set

    End Property

    Private _iLimit As Integer = 0
    Public Property ILimit() As Integer
        Get
            Return _iLimit
        End Get
        Set(value As Integer)
            If ValidateFilterValue(value) <> _iLimit Then
                Dim old = _iLimit
                _iLimit = ValidateFilterValue(value)
                ActivityLog.LogTrace(Me, $"Integral limit changed from {old} to {_iLimit} user wanted {value}")
                FilterLoaded = False
                NotifyPropertyChanged()
                IsDirty = True
                _loadPIDFilter()
            End If
        End Set
    End Property

#End Region 'PID Tuning Fields/Properties

    ''' <summary>
    ''' Every gain setter sets this False. Nothing in this class sets it True, so it must be set
    ''' from outside after a reload.
    ''' </summary>
    Private _filterLoaded As Boolean = False
    Public Property FilterLoaded() As Boolean
        Get
            Return _filterLoaded
        End Get
        Set(value As Boolean)
            If value <> _filterLoaded Then
                _filterLoaded = value
                NotifyPropertyChanged()
            End If
        End Set
    End Property

    ''' <summary>
    ''' IntegratorSum, IntegratorContribution and Derivative store any value as given. They are not
    ''' clamped, do not mark the component dirty and do not trigger a reload.
    ''' </summary>
    Private _integratorSum As Integer
    Public Property IntegratorSum() As Integer
        Get
            Return _integratorSum
        End Get
        Set(value As Integer)
            If _integratorSum <> value Then
                _integratorSum = value
                NotifyPropertyChanged()
            End If
        End Set
    End Property

    Private _integratorContribution As Integer
    Public Property IntegratorContribution() As Integer
        Get
            Return _integratorContribution
        End Get
        Set(value As Integer)
            If _integratorContribution <> value Then
                _integratorContribution = value
                NotifyPropertyChanged()
            End If
        End Set
    End Property

    Private _derivative As Integer
    Public Property Derivative() As Integer
        Get
            Return _derivative
        End Get
        Set(value As Integer)
            If (_derivative <> value) Then
                _derivative = value
                NotifyPropertyChanged()
            End If
        End Set
    End Property

#Region "Constructor"

    ''' <summary>
    ''' The delegates are stored unchanged. The version and reload delegates run on every gain
    ''' change, so they must be usable before any gain setter is called.
    ''' </summary>
    Public Sub New(getHardwareVersion As GetMajorHardwareVersion, ldPIDFilter As LoadPIDFilter, getStagehandName As GetStagehandName)
        _getMajorHardwareVersion = getHardwareVersion
        _loadPIDFilter = ldPIDFilter
        _getStagehandName = getStagehandName
    End Sub


#End Region 'Constructor

#Region "Methods"

    ''' <summary>
    ''' Function validates a received value compared to the set of allowed values for a data member.
    ''' </summary>
    ''' <param name="value">Integer to be compared against allowed value for data member.</param>
    ''' <returns>Integer value of validated value of PID filter member.</returns>
    Private Function ValidateFilterValue(value As Integer) As Integer
        Const _minPIDBound As Integer = 0
        ' Values below 0 become 0. On versions below 6 the upper bound is 32767, otherwise it is
        ' Integer.MaxValue. Example: -5 gives 0; 50000 gives 32767 on version 4 and 50000 on
        ' version 6.
        Dim _maxPIDBound As Integer = If(_getMajorHardwareVersion() < 6, 32767, Integer.MaxValue)
        If value < _minPIDBound Then
            Return _minPIDBound
        ElseIf value > _maxPIDBound Then
            Return _maxPIDBound
        Else
            Return value
        End If
    End Function

    Public Overrides Function ToString() As String

        ' Without a name delegate, a fixed label is returned. Otherwise the result is the name
        ' followed by "'s PID Tuning".
        If _getStagehandName Is Nothing Then
            Return "PID Tuning - "
        Else
            Return _getStagehandName() & "'s PID Tuning"
        End If

    End Function

#End Region ' Methods


End Class
