' Holds the IAuthorizationProvider handed to the constructor and publishes it as AuthProvider.
' Changes are announced through INotifyPropertyChanged so that bindings declared in the XAML can
' follow the current provider.
Option Strict On
Option Explicit On
Option Infer Off


Imports Zenletix.SpikemarkCore

''' <summary>
''' Interaction logic for UdpProperties.xaml
''' </summary>
Partial Public Class UdpProperties
    Implements System.ComponentModel.INotifyPropertyChanged

    Public Event PropertyChanged(sender As Object, e As System.ComponentModel.PropertyChangedEventArgs) Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged

    Private _authProvider As IAuthorizationProvider

    Public Property AuthProvider As IAuthorizationProvider
        Get
            Return _authProvider
        End Get
        Set(value As IAuthorizationProvider)
            ' IsNot is a reference check: re-setting the current instance, or Nothing when already
            ' Nothing, leaves the event unraised.
            If _authProvider IsNot value Then
                _authProvider = value
                RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs("AuthProvider"))
            End If
        End Set
    End Property

    Public Sub New(authProvider As IAuthorizationProvider)
        ' This call is required by the designer.
        InitializeComponent()
        ' Going through the property rather than the field fires PropertyChanged after the XAML
        ' has loaded.
        Me.AuthProvider = authProvider
        ' Add any initialization after the InitializeComponent() call.

    End Sub
End Class
