' Turns the switch states held by a Faults object into four Visibility values that a view can bind
' to directly. The constructor subscribes to the Faults object's PropertyChanged event. Each
' change is re-raised under this class's own property name, so bindings re-read the getters. The
' getters read the current switch state on every call and keep no copy of it.
Imports System.Windows
Imports Zenletix.SpikemarkCore
Imports System.ComponentModel

Namespace ViewModels
    ''' <summary>
    ''' Exposes each limit-override state as a Visibility so the view can bind warnings directly. A
    ''' warning shows only when the switch state is Activated; any other state hides it.
    ''' </summary>
    Public Class FaultsViewModel
        Inherits BaseViewModel

        ''' <summary>
        ''' Every getter reads from this object, and only its change notifications cause the view to
        ''' refresh.
        ''' </summary>
        Private ReadOnly _backingFaults As Faults

        Public Sub New(ByVal faults As Faults)
            ' The base class gets False here, the same value the other view models in this program
            ' pass.
            MyBase.New(False)

            _backingFaults = faults
            AddHandler _backingFaults.PropertyChanged, AddressOf HandleBackingFaultsPropertyChanged
        End Sub

        Public ReadOnly Property FwdLimitOverriden As Visibility
            Get
                ' Only Activated shows the warning; every other SwitchState collapses it.
                If _backingFaults.FwdLimOverriden = Stagehand.SwitchState.Activated Then
                    Return Visibility.Visible
                Else
                    Return Visibility.Collapsed
                End If
            End Get
        End Property

        Public ReadOnly Property RevLimitOverriden As Visibility
            Get
                If _backingFaults.RevLimOverriden = Stagehand.SwitchState.Activated Then
                    Return Visibility.Visible
                Else
                    Return Visibility.Collapsed
                End If
            End Get
        End Property

        Public ReadOnly Property UltLimitOverriden As Visibility
            Get
                If _backingFaults.UltLimOverriden = Stagehand.SwitchState.Activated Then
                    Return Visibility.Visible
                Else
                    Return Visibility.Collapsed
                End If
            End Get
        End Property

        Public ReadOnly Property SensorLimitOverriden As Visibility
            Get
                If _backingFaults.SensorLimOverriden = Stagehand.SwitchState.Activated Then
                    Return Visibility.Visible
                Else
                    Return Visibility.Collapsed
                End If
            End Get
        End Property

        ''' <summary>
        ''' This maps source names to view-model names one for one, such as "FwdLimOverriden" to
        ''' "FwdLimitOverriden". The spellings differ between the two sides, so renaming a property
        ''' on either side without changing this table stops that warning from updating. Names that
        ''' are not listed are ignored.
        ''' </summary>
        Private Sub HandleBackingFaultsPropertyChanged(ByVal sender As Object, ByVal e As PropertyChangedEventArgs)
            If e.PropertyName = "FwdLimOverriden" Then
                NotifyPropertyChanged("FwdLimitOverriden")
            End If

            If e.PropertyName = "RevLimOverriden" Then
                NotifyPropertyChanged("RevLimitOverriden")
            End If

            If e.PropertyName = "UltLimOverriden" Then
                NotifyPropertyChanged("UltLimitOverriden")
            End If

            If e.PropertyName = "SensorLimOverriden" Then
                NotifyPropertyChanged("SensorLimitOverriden")
            End If
        End Sub
    End Class
End Namespace
