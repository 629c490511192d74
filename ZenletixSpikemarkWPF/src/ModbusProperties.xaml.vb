' Holds the authorization provider and StagehandCommands set that a view works with, and exposes
' both as properties that announce a replacement through PropertyChanged. The constructor creates
' the designer's controls first and then assigns both values through the setters, so each argument
' that is not Nothing raises one notification.
Imports System.ComponentModel
Imports Zenletix.SpikemarkCore
Imports Zenletix.SpikemarkWPF.Commands.StagehandCommands
Imports Zenletix.SpikemarkWPF.ViewModels
Imports System.Runtime.CompilerServices

Public Class ModbusProperties : Implements INotifyPropertyChanged

    Public Sub New(ByVal authProvider As IAuthorizationProvider, ByVal stagehandCommands As StagehandCommands)
        ' This call is required by the designer.
        InitializeComponent()
        Me.AuthProvider = authProvider
        Me.StagehandCommands = stagehandCommands
    End Sub

    Public Property AuthProvider As IAuthorizationProvider
        Get
            Return Me._authProvider
        End Get
        Set(ByVal value As IAuthorizationProvider)
            ' Only a different reference raises the event; assigning the same instance again is
            ' silent.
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
                ' CallerMemberName supplies "StagehandCommands" here, which matches the explicit
                ' string that the AuthProvider setter passes.
                Me.NotifyPropertyChanged()
            End If
        End Set
    End Property
    Private _stagehandCommands As StagehandCommands

#Region "INotifyPropertyChanged"
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    ' NotifyPropertyChanged will raise the PropertyChanged event passing the
    ' source property that is being updated.
    Protected Overridable Sub NotifyPropertyChanged(<CallerMemberName> Optional propertyName As String = "")
        ' Listeners receive Me as the sender and the changed property's name; with no handlers
        ' attached, nothing happens.
        RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(propertyName))
    End Sub
#End Region
End Class
