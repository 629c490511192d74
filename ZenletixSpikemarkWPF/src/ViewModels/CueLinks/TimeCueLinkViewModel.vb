' Shows and edits a cue link that fires a fixed number of seconds after its parent cue.
' InitializeTemporaryValue copies DelaySeconds into TemporaryDelayTime for editing,
' UpdateFromTemporaryValue writes it back, and a DelaySeconds change on the link refreshes the
' DelayTime text.
Imports System.ComponentModel
Imports Zenletix.SpikemarkCore.CueLinks
Imports Zenletix.SpikemarkCore

Namespace ViewModels.CueLinks
    Public Class TimeCueLinkViewModel
        Inherits BaseCueLinkViewModel
        Private ReadOnly _backingTimeLink As TimeCueLink
        Private _temporaryDelayTime As Double

        Public Sub New(link As TimeCueLink, parentVm As CueVM, childVm As CueVM)
            MyBase.New(link, parentVm, childVm)
            _backingTimeLink = link
            AddHandler _backingTimeLink.PropertyChanged, AddressOf HandleBackingTimeLinkPropertyChanged
        End Sub

        Public ReadOnly Property BackingTimeLink As TimeCueLink
            Get
                Return _backingTimeLink
            End Get
        End Property

        ''' <summary>
        ''' Keeps at most one decimal with group separators and a trailing s, for example 1234.56
        ''' shows as 1,234.6s and 0 as 0s.
        ''' </summary>
        Public ReadOnly Property DelayTime As String
            Get
                Return $"{BackingTimeLink.DelaySeconds:#,##0.#}s"
            End Get
        End Property

        ''' <summary>
        ''' A new value within 0.001 of the current one is dropped without a notification.
        ''' </summary>
        Public Property TemporaryDelayTime As Double
            Get
                Return _temporaryDelayTime
            End Get
            Set(ByVal value As Double)
                If Doubles.AreEqual(_temporaryDelayTime, value, 0.001) = True Then Return
                _temporaryDelayTime = value
                NotifyPropertyChanged("TemporaryDelayTime")
            End Set
        End Property

        Public Overrides Sub InitializeTemporaryValue()
            TemporaryDelayTime = BackingTimeLink.DelaySeconds
        End Sub

        Public Overrides Sub UpdateFromTemporaryValue()
            BackingTimeLink.DelaySeconds = TemporaryDelayTime
        End Sub

        ''' <summary>
        ''' The link time is the configured delay itself, with no trajectory calculation involved.
        ''' </summary>
        Protected Overrides Function GetLinkTime() As Double
            Return BackingTimeLink.DelaySeconds
        End Function

        ''' <summary>
        ''' DelayTime is computed from DelaySeconds, so it is the one property refreshed here.
        ''' </summary>
        Private Sub HandleBackingTimeLinkPropertyChanged(ByVal sender As Object, ByVal e As PropertyChangedEventArgs)
            If e.PropertyName = "DelaySeconds" Then
                NotifyPropertyChanged("DelayTime")
            End If
        End Sub
    End Class
End Namespace
