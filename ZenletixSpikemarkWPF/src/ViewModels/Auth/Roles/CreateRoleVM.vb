' Backs a dialog for creating a role from a name, a description and a set of ticked permissions,
' where picking an existing role pre-ticks that role's permissions. Every change to the name runs
' ValidateRoleName, which sets ErrorMessage and refreshes whether the create command is enabled.
' The role list is rebuilt whenever the role manager's items change. After a successful AddItem
' the dialog raises RoleCreated, closes its window if one is set and resets all fields for reuse.
Imports System.Collections.ObjectModel
Imports System.Windows.Input
Imports Zenletix.SpikemarkCore
Imports Zenletix.SpikemarkCore.Auth.Roles
Imports Zenletix.SpikemarkCore.Auth.Permissions
Imports Zenletix.SpikemarkCore.Auth.Aspects
Imports Zenletix.SpikemarkWPF.Commands

Namespace ViewModels.Auth.Roles
Public Class CreateRoleVM
    Inherits BaseViewModel
    Public Const DuplicateRoleNameError As String = "Role with this name already exists."
    Public Const EmptyRoleNameError As String = "Role name cannot be empty."
    Public Const CreationError As String = "An error occurred while creating the role. Please try again."

    Public Shared RoleManager As IRoleManager = AuthProvider.Instance.RoleManager
    ''' <summary>
    ''' Placeholder choice with no permissions, so selecting it unticks every permission; the same
    ''' instance is appended to each rebuilt role list, so the reference check in the SelectedRole
    ''' setter matches it.
    ''' </summary>
    Public Shared DefaultSelectedRole As RoleDataVM = New RoleDataVM(New SpikemarkRole("None", New List(Of Permission)(), True, "", False))

    Public Event RoleCreated As EventHandler
    Property CreateRoleWindow As CreateRolePopup

    Private _roleName As String
    Public Property RoleName As String
        Get
            Return _roleName
        End Get
        Set(value As String)
            ' VB string comparison treats Nothing as equal to an empty string, so the
            ' constructor's first assignment of String.Empty raises nothing and runs no
            ' validation.
            If value <> _roleName Then
                _roleName = value
                ValidateRoleName()
                NotifyPropertyChanged("RoleName")
            End If
        End Set
    End Property

    Private _roleDescription As String
    Public Property RoleDescription As String
        Get
            Return _roleDescription
        End Get
        Set(value As String)
            If value <> _roleDescription Then
                _roleDescription = value
                NotifyPropertyChanged("RoleDescription")
            End If
        End Set
    End Property

    Private _availableRoles As ObservableCollection(Of RoleDataVM)
    Public Property AvailableRoles As ObservableCollection(Of RoleDataVM)
        Get
            Return _availableRoles
        End Get
        Set(value As ObservableCollection(Of RoleDataVM))
            If value IsNot _availableRoles Then
                _availableRoles = value
                NotifyPropertyChanged("AvailableRoles")
            End If
        End Set
    End Property
    Private _selectedRole As RoleDataVM
    Public Property SelectedRole As RoleDataVM
        Get
            Return _selectedRole
        End Get
        Set(value As RoleDataVM)
            If value IsNot _selectedRole Then
                _selectedRole = value
                NotifyPropertyChanged("SelectedRole")
                If value IsNot Nothing Then
                    ' The chosen role acts as a template: its permissions overwrite the current
                    ' ticks, so earlier manual ticks are lost.
                    SelectPermissionsFromRole(value)
                End If
            End If
        End Set
    End Property

    Private _availablePermissions As ObservableCollection(Of PermissionVM)
    Public Property AvailablePermissions As ObservableCollection(Of PermissionVM)
        Get
            Return _availablePermissions
        End Get
        Set(value As ObservableCollection(Of PermissionVM))
            If value IsNot _availablePermissions Then
                _availablePermissions = value
                NotifyPropertyChanged("AvailablePermissions")
            End If
        End Set
    End Property

    Private _errorMessage As String
    Property ErrorMessage As String
        Get
            Return _errorMessage
        End Get
        Set(value As String)
            If value <> _errorMessage Then
                _errorMessage = value
                NotifyPropertyChanged("ErrorMessage")
            End If
        End Set
    End Property

    Property CreateRoleCommand As ICommand
    Property CancelCommand As ICommand

    Public Sub New()
        MyBase.New()
        RoleName = String.Empty
        RoleDescription = String.Empty
        ErrorMessage = String.Empty
        LoadAvailableRoles()
        ' Must run before SelectedRole is assigned, because the setter walks AvailablePermissions
        ' to apply the template.
        LoadAvailablePermissions()
        SelectedRole = CreateRoleVM.DefaultSelectedRole
        CreateRoleCommand = New RelayCommand(Sub() CreateRole(), Function() CanCreateRole(), Nothing)
        CancelCommand = New RelayCommand(Sub() CancelCreateRole(), Nothing, Nothing)
        ' Called explicitly because the RoleName assignment above did not validate; a new dialog
        ' therefore opens showing the empty-name error with create disabled.
        ValidateRoleName()
        ' Relaxed delegate conversion lets the parameterless LoadAvailableRoles handle
        ' CollectionChanged, so any change in the manager rebuilds the list.
        AddHandler RoleManager.Items.CollectionChanged, AddressOf LoadAvailableRoles
    End Sub

    Private Sub ValidateRoleName()
        If String.IsNullOrEmpty(RoleName) Then
            ErrorMessage = EmptyRoleNameError
        ElseIf RoleManager.ItemExists(RoleName) Then
            ErrorMessage = DuplicateRoleNameError
        Else
            ErrorMessage = String.Empty
        End If
        RaiseRelayCommands()
    End Sub

    Private Sub SelectPermissionsFromRole(role As RoleDataVM)
        For Each p In AvailablePermissions
            ' Matches by name, not by reference; for example, a role holding permissions named A
            ' and B ticks A and B and unticks all others.
            p.IsSelected = role.Permissions.Any(Function(perm As Permission) perm.Name = p.Name)
        Next
    End Sub

    Private Sub LoadAvailableRoles()
        AvailableRoles = New ObservableCollection(Of RoleDataVM)
        For Each role In RoleManager.Items.Values
            If role.HasUniversalPermissions Then
                Continue For
            End If
            Dim newRoleVM As New RoleDataVM(role)
            Me.AvailableRoles.Add(newRoleVM)
        Next
        AvailableRoles.Add(CreateRoleVM.DefaultSelectedRole)
    End Sub

    Private Sub LoadAvailablePermissions()
        AvailablePermissions = New ObservableCollection(Of PermissionVM)
        For Each permission In SpikemarkPermissions.PermissionsCollection.Values
            Dim permVM = New PermissionVM(permission, False)
            Me.AvailablePermissions.Add(permVM)
        Next
    End Sub

    Private Sub ClearRoleData()
        RoleName = String.Empty
        RoleDescription = String.Empty
        SelectedRole = CreateRoleVM.DefaultSelectedRole
        ' Setting RoleName to empty above re-ran validation and set the empty-name error; clearing
        ' it here hides the message until the next edit, while create stays disabled.
        ErrorMessage = String.Empty
        ' Reset explicitly because if SelectedRole already held the default, its setter sees no
        ' change and leaves the ticks as they were.
        For Each permission As PermissionVM In AvailablePermissions
            permission.IsSelected = False
        Next
    End Sub

#Region "Modify Role"
    Private Function CanCreateRole() As Boolean
        Return (Not String.IsNullOrEmpty(RoleName) AndAlso Not CreateRoleVM.RoleManager.ItemExists(RoleName))
    End Function

    <AuthorizationAspect(AdminOnly:=True)>
    Private Sub CreateRole()
        ' Re-validates because the same name may have been added to the manager since the last
        ' edit.
        ValidateRoleName()
        If CanCreateRole() Then
            Dim selectedPermissions As List(Of Permission) = (From p In AvailablePermissions Where p.IsSelected Select p._permission).ToList()
            Dim createdRole As SpikemarkRole = New SpikemarkRole(RoleName, selectedPermissions, True, RoleDescription, False)
            ' On False the dialog stays open with CreationError and keeps everything entered.
            Dim roleCreated As Boolean = CreateRoleVM.RoleManager.AddItem(createdRole)
            If Not roleCreated Then
                ErrorMessage = CreationError
                Return
            End If
            ' Raised before closing and clearing, so handlers still see the filled-in fields.
            RaiseEvent RoleCreated(Me, EventArgs.Empty)
            If CreateRoleWindow IsNot Nothing Then
                CreateRoleWindow.Close()
            End If
            ClearRoleData()
        End If
    End Sub

    Private Sub CancelCreateRole()
        If Me.CreateRoleWindow IsNot Nothing Then
            Me.CreateRoleWindow.Close()
        End If
    End Sub

    Private Sub RaiseRelayCommands()
        ' The cast requires CreateRoleCommand to be assigned already, which is why the constructor
        ' validates only after building the commands.
        DirectCast(CreateRoleCommand, RelayCommand).RaiseCanExecuteChanged()
    End Sub
#End Region
End Class
End Namespace
