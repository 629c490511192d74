' Holds an authorization provider, a StagehandCommands set and a StageViewModel for a view, each
' exposed as a property that raises PropertyChanged when a different reference is assigned. The
' constructor creates the designer's controls and then assigns all three through the setters. A
' RequestNavigate handler opens a hyperlink's target with Process.Start instead of navigating
' inside the window.
Imports Zenletix.SpikemarkWPF.ViewModels
Imports System.Windows.Navigation
Imports System.ComponentModel
Imports Zenletix.SpikemarkCore
Imports Zenletix.SpikemarkWPF.Commands.StagehandCommands
Imports System.Runtime.CompilerServices

Public Class MotorProperties : Implements INotifyPropertyChanged

    Public Sub New(ByVal authProvider As IAuthorizationProvider, ByVal stagehandCommands As StagehandCommands, ByVal stageVm As StageViewModel)
        ' This call is required by the designer.
        InitializeComponent()
        Me.AuthProvider = authProvider
        Me.StagehandCommands = stagehandCommands
        ' Because the backing fields start as Nothing, each argument that is not Nothing raises
        ' one notification, last of all for StageVM.
        Me.StageVM = stageVm
    End Sub

    Public Property AuthProvider As IAuthorizationProvider
        Get
            Return Me._authProvider
        End Get
        Set(ByVal value As IAuthorizationProvider)
            If Object.ReferenceEquals(Me._authProvider, value) = False Then
                Me._authProvider = value
                Me.NotifyPropertyChanged("AuthProvider")
            End If
        End Set
    End Property
    Private _authProvider As IAuthorizationProvider

    Public Property StagehandCommands As StagehandCommands
        Get
            Return Me._stagehandCommands
        End Get
        Set(value As StagehandCommands)
            If Object.ReferenceEquals(Me._stagehandCommands, value) = False Then
                Me._stagehandCommands = value
                Me.NotifyPropertyChanged("StagehandCommands")
            End If
        End Set
    End Property
    Private _stagehandCommands As StagehandCommands

    Public Property StageVM As StageViewModel
        Get
            Return Me._stageVm
        End Get
        Set(value As StageViewModel)
            ' Only a different StageViewModel instance raises "StageVM"; assigning the same one
            ' again is silent.
            If Object.ReferenceEquals(Me._stageVm, value) = False Then
                Me._stageVm = value
                Me.NotifyPropertyChanged("StageVM")
            End If
        End Set
    End Property
    Private _stageVm As StageViewModel

#Region "Open Website"
    Private Sub NavigateToWebsite(sender As Object, e As RequestNavigateEventArgs)
        ' Setting Handled first keeps the hyperlink from also navigating inside the window, even
        ' when the launch below fails.
        e.Handled = True
        Try
            ' The absolute form of the URI goes to Process.Start. Any exception it throws is
            ' caught and discarded, so a failed launch shows no message and leaves the window
            ' unchanged.
            Process.Start(e.Uri.AbsoluteUri)
        Catch ex As Exception
        End Try
    End Sub
#End Region

#Region "INotifyPropertyChanged"
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    ' NotifyPropertyChanged will raise the PropertyChanged event passing the
    ' source property that is being updated.
    Protected Overridable Sub NotifyPropertyChanged(<CallerMemberName> Optional propertyName As String = "")
        ' Me is the sender; the name comes from the caller, or through CallerMemberName when a
        ' setter omits it.
        RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(propertyName))
    End Sub
#End Region
End Class
