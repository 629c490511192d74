' Holds three services for a view: an authorization provider, a StagehandCommands set and a
' GroupChildrenCommands set. Each is exposed as a property that raises PropertyChanged only when a
' different reference is assigned. The constructor creates the designer's controls first and then
' assigns all three through those setters.
Imports System.ComponentModel
Imports Zenletix.SpikemarkCore
Imports Zenletix.SpikemarkWPF.Commands.StagehandCommands
Imports Zenletix.SpikemarkWPF.Commands.GroupChildrenCommands
Imports Zenletix.SpikemarkWPF.ViewModels
Imports System.Runtime.CompilerServices

Public Class MotorGroupProperties : Implements INotifyPropertyChanged

    Public Sub New(ByVal authProvider As IAuthorizationProvider, ByVal stagehandCommands As StagehandCommands,
                   ByVal groupChildrenCommands As GroupChildrenCommands)
        ' This call is required by the designer.
        InitializeComponent()
        ' Every backing field starts as Nothing, so each argument that is not Nothing raises one
        ' notification here, in the order AuthProvider, StagehandCommands, GroupChildrenCommands.
        Me.AuthProvider = authProvider
        Me.StagehandCommands = stagehandCommands
        Me.GroupChildrenCommands = groupChildrenCommands
    End Sub

    Public Property AuthProvider As IAuthorizationProvider
        Get
            Return Me._authProvider
        End Get
        Set(ByVal value As IAuthorizationProvider)
            If Object.ReferenceEquals(Me._authProvider, value) = False Then
                Me._authProvider = value
                ' This setter raises the event directly instead of calling NotifyPropertyChanged.
                ' A derived class that overrides NotifyPropertyChanged therefore sees changes to
                ' StagehandCommands and GroupChildrenCommands but not to AuthProvider.
                RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs("AuthProvider"))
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
                ' The name is passed as a literal, so it must match the property name exactly for
                ' listeners that filter on PropertyName.
                Me.NotifyPropertyChanged("StagehandCommands")
            End If
        End Set
    End Property
    Private _stagehandCommands As StagehandCommands

    Public Property GroupChildrenCommands As GroupChildrenCommands
        Get
            Return Me._groupChildrenCommands
        End Get
        Set(value As GroupChildrenCommands)
            ' Reference comparison means that reassigning the same command set raises nothing.
            If Object.ReferenceEquals(Me._groupChildrenCommands, value) = False Then
                Me._groupChildrenCommands = value
                Me.NotifyPropertyChanged("GroupChildrenCommands")
            End If
        End Set
    End Property
    Private _groupChildrenCommands As GroupChildrenCommands

#Region "INotifyPropertyChanged"
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    ' NotifyPropertyChanged will raise the PropertyChanged event passing the
    ' source property that is being updated.
    Protected Overridable Sub NotifyPropertyChanged(<CallerMemberName> Optional propertyName As String = "")
        ' Overridable, so a derived class can add work to StagehandCommands and
        ' GroupChildrenCommands notifications; calling the base keeps the event raised.
        RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(propertyName))
    End Sub
#End Region
End Class
