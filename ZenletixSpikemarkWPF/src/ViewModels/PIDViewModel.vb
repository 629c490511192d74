' Presents the gains and live values of a PIDTuning object to the UI as formatted strings. The
' editable properties parse the text back to an Integer and write it to the wrapped object; each
' carries a permission name through AuthorizationAspect. The read-only properties only format
' their values. Change notifications from the wrapped object are relayed under the same property
' names, so bindings refresh when values change underneath.
Imports System.ComponentModel
Imports Zenletix.SpikemarkCore.Auth.Aspects
Imports Zenletix.SpikemarkCore

Namespace ViewModels
Public Class  PIDViewModel
    Inherits BaseViewModel

    ''' <summary>
    ''' Set once in the constructor, which also subscribes to its PropertyChanged; the shown code
    ''' never removes that handler.
    ''' </summary>
    Private ReadOnly _backingPID As PIDTuning


    Public Sub New(ByVal pid As PIDTuning)
        MyBase.New(False)

        _backingPID = pid

        AddHandler _backingPID.PropertyChanged, AddressOf HandleBackingPIDPropertyChanged

    End Sub

    <AuthorizationAspect(PermissionName:="P Gain")> _
    Public Property PGain() As String
        Get
            ' Grouped thousands with at least one digit: with a comma separator, 12345 shows as
            ' "12,345" and 0 as "0".
            Return Format(_backingPID.PGain, "###,##0")
        End Get
        Set(ByVal value As String)
            ' Commas are stripped, so a displayed "12,345" parses back as 12345. Text that still
            ' fails Integer.TryParse, such as "12.5", "abc" or a value beyond Integer range,
            ' leaves the gain unchanged and raises no notification.
            value = value.Replace(",", "")
            Dim val As Integer
            If Integer.TryParse(value, val) Then
                _backingPID.PGain = val
                NotifyPropertyChanged("PGain")
            End If
        End Set
    End Property

    <AuthorizationAspect(PermissionName:="D Gain")> _
    Public Property DGain() As String
        Get
            Return Format(_backingPID.DGain, "###,##0")
        End Get
        Set(ByVal value As String)
            ' Same parse-and-write rule as PGain: a failed parse leaves DGain untouched.
            value = value.Replace(",", "")
            Dim val As Integer
            If Integer.TryParse(value, val) Then
                _backingPID.DGain = val
                NotifyPropertyChanged("DGain")
            End If
        End Set
    End Property

    <AuthorizationAspect(PermissionName:="D Sampling")> _
    Public Property DSampling() As String
        Get
            Return Format(_backingPID.DSampling, "###,##0")
        End Get
        Set(ByVal value As String)
            value = value.Replace(",", "")
            Dim val As Integer
            If Integer.TryParse(value, val) Then
                _backingPID.DSampling = val
                NotifyPropertyChanged("DSampling")
            End If
        End Set
    End Property

    <AuthorizationAspect(PermissionName:="I Gain")> _
    Public Property IGain() As String
        Get
            Return Format(_backingPID.IGain, "###,##0")
        End Get
        Set(ByVal value As String)
            value = value.Replace(",", "")
            Dim val As Integer
            If Integer.TryParse(value, val) Then
                _backingPID.IGain = val
                NotifyPropertyChanged("IGain")
            End If
        End Set
    End Property

    <AuthorizationAspect(PermissionName:="I Limit")> _
    Public Property ILimit() As String
        Get
            ' Wider mask with the same behaviour: 1234567 shows as "1,234,567".
            Return Format(_backingPID.ILimit, "#,###,###,##0")
        End Get
        Set(ByVal value As String)
            value = value.Replace(",", "")
            Dim val As Integer
            If Integer.TryParse(value, val) Then
                _backingPID.ILimit = val
                NotifyPropertyChanged("ILimit")
            End If
        End Set
    End Property

    ''' <summary>
    ''' The read-only values have no setter and reach the UI only through the relayed notifications
    ''' below.
    ''' </summary>
    Public ReadOnly Property FilterLoaded() As String
        Get
            Return _backingPID.FilterLoaded
        End Get
    End Property

    Public ReadOnly Property IntegratorSum() As String
        Get
            Return Format(_backingPID.IntegratorSum, "#,###,###,##0")
        End Get
    End Property

    Public ReadOnly Property IntegratorContribution() As String
        Get
            Return Format(_backingPID.IntegratorContribution, "#,###,###,##0")
        End Get

    End Property

    Public ReadOnly Property Derivative() As String
        Get
            Return Format(_backingPID.Derivative, "#,###,###,##0")
        End Get
    End Property

    ''' <summary>
    ''' Relays only these nine names and ignores any other. Each test is independent, but since the
    ''' names differ, at most one fires per event.
    ''' </summary>
    Private Sub HandleBackingPIDPropertyChanged(sender As Object, e As PropertyChangedEventArgs)
        If e.PropertyName = "PGain" Then
            NotifyPropertyChanged("PGain")
        End If

        If e.PropertyName = "DGain" Then
            NotifyPropertyChanged("DGain")
        End If

        If e.PropertyName = "IGain" Then
            NotifyPropertyChanged("IGain")
        End If

        If e.PropertyName = "DSampling" Then
            NotifyPropertyChanged("DSampling")
        End If

        If e.PropertyName = "ILimit" Then
            NotifyPropertyChanged("ILimit")
        End If

        If e.PropertyName = "FilterLoaded" Then
            NotifyPropertyChanged("FilterLoaded")
        End If

        If e.PropertyName = "IntegratorSum" Then
            NotifyPropertyChanged("IntegratorSum")
        End If

        If e.PropertyName = "IntegratorContribution" Then
            NotifyPropertyChanged("IntegratorContribution")
        End If

        If e.PropertyName = "Derivative" Then
            NotifyPropertyChanged("Derivative")
        End If

    End Sub


End Class
End Namespace
