Imports Zenletix.SpikemarkCore.Auth.Permissions
Imports Zenletix.SpikemarkWPF.ViewModels.Auth.Roles
Imports System.Collections.ObjectModel

''' <summary>
''' ViewModel to manage available permissions in a given context.
''' Currently, does not account for permission hierarchy.
''' </summary>
Public Class PermissionsManagementVM
    Inherits ViewModels.BaseViewModel

    Public Sub New()
        Me.LoadAvailablePermissions()
    End Sub

    Private _availablePermissions As ObservableCollection(Of PermissionVM)

    ''' <summary>
    ''' Represents the list of permissions available for assignment in the current app state.
    ''' </summary>
    Public Property AvailablePermissions As ObservableCollection(Of PermissionVM)
        Get
            Return _availablePermissions
        End Get
        Set(ByVal value As ObservableCollection(Of PermissionVM))
            ' Assigning the same instance raises no change notification.
            If value Is _availablePermissions Then Return
            _availablePermissions = value
            Me.NotifyPropertyChanged("AvailablePermissions")
        End Set
    End Property

    Private Sub LoadAvailablePermissions()
        ' A fresh collection replaces any earlier one and notifies bindings. The following
        ' additions reach them through the collection's own events.
        Me.AvailablePermissions = New ObservableCollection(Of PermissionVM)
        For Each permission In SpikemarkPermissions.PermissionsCollection.Values
            ' One entry is created per value of PermissionsCollection, each constructed with
            ' False.
            Dim componentRole = New PermissionVM(permission, False)
            Me.AvailablePermissions.Add(componentRole)
        Next
    End Sub
End Class
