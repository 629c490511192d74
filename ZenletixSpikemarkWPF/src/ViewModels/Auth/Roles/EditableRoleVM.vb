' Lets an administrator edit one role through a committed copy (TargetRole) and a working copy
' (TempRole) that the checkboxes and editor change. Each permission is wrapped in a PermissionVM.
' Ticking one adds its permission to TempRole and unticking removes it; every change then
' recomputes the status text and the enabled state of Save, Delete and Cancel. Save writes
' TempRole back into its underlying role record, rebuilds TargetRole from that record and passes
' it to the shared role manager. Cancel restores TempRole from the record, and ReloadPermissions
' sets the checkboxes back to match TargetRole. RoleDataVM keeps its own copy of a role's name and
' permission set, so edits touch the record only when SaveChanges runs.
Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Input
Imports ZENLETIX.DataStructures
Imports Zenletix.SpikemarkCore
Imports Zenletix.SpikemarkCore.Auth.Permissions
Imports Zenletix.SpikemarkCore.Auth.Roles
Imports Zenletix.SpikemarkWPF.Commands
Imports Zenletix.SpikemarkWPF.Controls.RoleManagement
Imports Zenletix.SpikemarkWPF.ViewModels

Namespace ViewModels.Auth.Roles
Public Class EditableRoleVM
    Inherits BaseViewModel

#Region "Variables & Properties"

    'Class-level
    Public Shared Property RoleEditor As RoleEditingControl
    Public Shared Property RoleManager As IRoleManager
    Public Shared UnsavedChangesText = "Unsaved changes"
    Public Shared UpToDateText = "No changes to save"

    Public Const NonEditableText As String = "Cannot edit this role."
    Public Const CannotDeleteRoleText As String = "Cannot delete role with users in it."

    ''' <summary>
    ''' Bound as the delete hint; the UsersInRole setter is the only code here that writes it.
    ''' </summary>
    Public Property TooltipText As String
        Get
            Return _tooltipText
        End Get
        Set(value As String)
            If value <> _tooltipText Then
                _tooltipText = value
                NotifyPropertyChanged("TooltipText")
            End If
        End Set
    End Property
    Private _tooltipText As String

    Public Property StatusText As String
        Get
            Return _statusText
        End Get
        Set(value As String)
            If value <> _statusText Then
                _statusText = value
                NotifyPropertyChanged("StatusText")
            End If
        End Set
    End Property
    Private _statusText As String

    ''' <summary>
    ''' The committed state that TempRole is compared against; only this class and subclasses may
    ''' replace it.
    ''' </summary>
    Public Property TargetRole As RoleDataVM
        Get
            Return _targetRole
        End Get
        Protected Set(value As RoleDataVM)
            If value IsNot _targetRole Then
                _targetRole = value
                NotifyPropertyChanged("TargetRole")
            End If
        End Set
    End Property
    Private _targetRole As RoleDataVM

    ''' <summary>
    ''' Working copy that receives the user's edits until Save or Cancel.
    ''' </summary>
    Public Property TempRole As RoleDataVM
        Get
            Return _tempRole
        End Get
        Set(value As RoleDataVM)
            If value IsNot _tempRole Then
                _tempRole = value
                NotifyPropertyChanged("TempRole")
            End If
        End Set
    End Property
    Private _tempRole As RoleDataVM

    Public Property UsersInRole As List(Of UserData)
        Get
            Return _usersInRole
        End Get
        Set(value As List(Of UserData))
            If value IsNot _usersInRole Then
                _usersInRole = value
                ' Example: a role holding two users shows CannotDeleteRoleText, while an empty
                ' list clears the hint.
                If _usersInRole.Count > 0 Then
                    TooltipText = CannotDeleteRoleText
                Else
                    TooltipText = ""
                End If
                NotifyPropertyChanged("UsersInRole")
            End If
        End Set
    End Property
    Private _usersInRole As List(Of UserData)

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
    Private _availablePermissions As ObservableCollection(Of PermissionVM)

    Public ReadOnly Property PermissionsListVisibility As Visibility
        Get
            ' Empty roles and roles with universal permissions hide the permission checklist,
            ' since they cannot be edited.
            If Me.IsReadOnly Then
                Return Visibility.Collapsed
            End If
            Return Visibility.Visible
        End Get
    End Property
    Public ReadOnly Property IsReadOnly As Boolean
        Get
            Return TargetRole Is Nothing Or TargetRole.IsEmptyRole Or TargetRole.IsAdmin
        End Get
    End Property
    Public ReadOnly Property IsDeleteable As Boolean
        Get
            Return TargetRole.IsDeletable
        End Get
    End Property
    Public ReadOnly Property HasUnsavedChanges As Boolean
        Get
            ' Uses RoleDataVM.Equals, so reordering the same permissions is not an unsaved change,
            ' but a different name, count or GUID is.
            Return Not TargetRole.Equals(TempRole)
        End Get
    End Property

#Region "Commands"
    Public Property RoleSelectedCommand As ICommand
        Get
            Return _RoleSelectedCommand
        End Get
        Set(value As ICommand)
            _RoleSelectedCommand = value
        End Set
    End Property

    Public Property SaveRoleCommand As ICommand
        Get
            Return _SaveRoleCommand
        End Get
        Set(value As ICommand)
            _SaveRoleCommand = value
        End Set
    End Property

    Public Property DeleteRoleCommand As ICommand
        Get
            Return _DeleteRoleCommand
        End Get
        Set(value As ICommand)
            _DeleteRoleCommand = value
        End Set
    End Property

    Public Property CancelCommand As ICommand
        Get
            Return _CancelCommand
        End Get
        Set(value As ICommand)
            _CancelCommand = value
        End Set
    End Property

    ''' <summary>
    ''' RoleSelectedCommand has no CanExecute, so RaiseCommandChanged leaves it out.
    ''' </summary>
    Private _RoleSelectedCommand As ICommand
    Private _SaveRoleCommand As ICommand
    Private _DeleteRoleCommand As ICommand
    Private _CancelCommand As ICommand
#End Region

#End Region 'Variables & Properties

#Region "Ctors"

    'Class-level
    Public Sub New(targetRole As RoleDataVM)
        MyBase.New
        ' TargetRole must be set before the clone, the status text and the permission load,
        ' because all three read it.
        Me.TargetRole = targetRole
        Me.TempRole = targetRole.Clone()
        SetStatusText()
        AddHandler Me.TargetRole.PropertyChanged, AddressOf Me.OnTargetRolePropertyChanged
        AddHandler Me.TempRole.PropertyChanged, AddressOf Me.OnTempRolePropertyChanged
        ' Commands are created before the permission list so that OnPermissionVmChanged finds them
        ' when it refreshes their state.
        InitializeCommands()
        LoadAvailablePermissions()
        ' Setting the list also sets the delete hint, and the subscription below keeps it current
        ' as users change.
        UsersInRole = AuthProvider.Instance.GetUsersByRole(targetRole.RoleName)
        AddHandler AuthProvider.Instance.UsersListChanged, AddressOf Me.OnUserListChanged
    End Sub
#End Region 'Ctors

#Region "Delegates"

    Private Function CanExecuteSaveRole() As Boolean
        ' Example: an editable role with {A}; ticking B makes TempRole {A, B}, the counts differ,
        ' and Save is enabled. Unticking B makes the two equal again and disables it.
        Return Me.IsReadOnly = False And Me.HasUnsavedChanges = True
    End Function

    Private Function CanExecuteDeleteRole() As Boolean
        ' Deletion also needs an empty user list and a role record that is marked deletable.
        Return Me.IsReadOnly = False AndAlso UsersInRole.Count = 0 AndAlso IsDeleteable
    End Function

    Private Function CanExecuteCancel() As Boolean
        Return Me.IsReadOnly = False And Me.HasUnsavedChanges = True
    End Function

    <SpikemarkCore.Auth.Aspects.AuthorizationAspect(AdminOnly:=True)>
    Private Sub OnRoleSelectedExecute()
        ' The old working copy is unhooked first so that its later changes no longer update this
        ' view model.
        RemoveHandler Me.TempRole.PropertyChanged, AddressOf Me.OnTempRolePropertyChanged
        Me.TempRole = TargetRole.Clone()
        AddHandler Me.TempRole.PropertyChanged, AddressOf Me.OnTempRolePropertyChanged
        If RoleEditor IsNot Nothing Then
            ' The editor binds to the fresh working copy rather than the discarded one.
            RoleEditor.DataContext = Me.TempRole
        End If
        ReloadPermissions()
        RaiseCommandChanged()
    End Sub
    <SpikemarkCore.Auth.Aspects.AuthorizationAspect(AdminOnly:=True)>
    Private Sub OnSaveRoleExecute()
        ' The edits are written into the role record first, so the clone below, which is built
        ' from that record, picks them up.
        Me.TempRole.SaveChanges()
        Me.TargetRole = Me.TempRole.Clone
        If RoleManager IsNot Nothing Then
            RoleManager.UpdateItem(Me.TempRole.RoleData)
        End If
        ' The checkboxes are matched to the new TargetRole, and the command states are recomputed
        ' now that TempRole equals it.
        ReloadPermissions()
        RaiseCommandChanged()
    End Sub
    <SpikemarkCore.Auth.Aspects.AuthorizationAspect(AdminOnly:=True)>
    Private Sub OnDeleteRoleExecute()
        ' Checked again because Execute can be called without going through CanExecute.
        If Me.CanExecuteDeleteRole Then
            If MessageBox.Show("Are you sure you want to delete the role '" + Me.TargetRole.RoleName + "'?", "Delete Role", MessageBoxButton.YesNo, MessageBoxImage.Exclamation) = MessageBoxResult.Yes Then
                ' No deletion happens here; whoever subscribes to DeleteRoleEvent performs it
                ' after the user confirms.
                RaiseEvent DeleteRoleEvent(Me, EventArgs.Empty)
            End If
        End If
    End Sub
    <SpikemarkCore.Auth.Aspects.AuthorizationAspect(AdminOnly:=True)>
    Private Sub OnCancelExecute()
        ' TempRole is restored from the role record before the checkboxes are reloaded, so the add
        ' and remove calls the reload triggers land on the restored set.
        Me.TempRole.ResetChanges()
        Me.RaiseCommandChanged()
        Me.ReloadPermissions()
        Me.SetStatusText()
    End Sub

#End Region 'Delegates

#Region "Events"

    Public Event DeleteRoleEvent As EventHandler

    ''' <summary>
    ''' The two role handlers do the same work: each change to either copy can flip
    ''' HasUnsavedChanges, so the commands and status are refreshed.
    ''' </summary>
    Private Sub OnTargetRolePropertyChanged(sender As Object, e As PropertyChangedEventArgs)
        NotifyPropertyChanged("TargetRole")
        RaiseCommandChanged()
        SetStatusText()
    End Sub

    Private Sub OnTempRolePropertyChanged(sender As Object, e As PropertyChangedEventArgs)
        NotifyPropertyChanged("TempRole")
        RaiseCommandChanged()
        SetStatusText()
    End Sub

    Private Sub OnPermissionVmChanged(sender As Object, e As PropertyChangedEventArgs)
        ' Only selection changes alter TempRole's permissions; the status is refreshed for any
        ' property change.
        If e.PropertyName = "IsSelected" Then
            Dim change = DirectCast(sender, PermissionVM)
            If change.IsSelected Then
                Me.TempRole.Permissions.Add(change._permission)
            Else
                Me.TempRole.Permissions.Remove(change._permission)
            End If
            RaiseCommandChanged()
        End If
        SetStatusText()
    End Sub

    Private Sub OnUserListChanged()
        ' Queries by TargetRole's current name, so after a saved rename the new name is used.
        UsersInRole = AuthProvider.Instance.GetUsersByRole(TargetRole.RoleName)
    End Sub

#End Region 'Events

#Region "Methods"

    'Instance
    Private Sub InitializeCommands()
        RoleSelectedCommand = New RelayCommand(AddressOf Me.OnRoleSelectedExecute, Nothing, Nothing)
        ' Each command except RoleSelectedCommand gets a guard; the guards are re-evaluated only
        ' when RaiseCommandChanged runs.
        SaveRoleCommand = New RelayCommand(AddressOf Me.OnSaveRoleExecute, AddressOf Me.CanExecuteSaveRole, Nothing)
        DeleteRoleCommand = New RelayCommand(AddressOf Me.OnDeleteRoleExecute, AddressOf Me.CanExecuteDeleteRole, Nothing)
        CancelCommand = New RelayCommand(AddressOf Me.OnCancelExecute, AddressOf Me.CanExecuteCancel, Nothing)
    End Sub

    Private Sub SetStatusText()
        ' Empty roles are tested before IsReadOnly, which is also true for them, so they read "No
        ' role selected." and not NonEditableText.
        If TargetRole.IsEmptyRole Then
            StatusText = "No role selected."
        ElseIf IsReadOnly Then
            StatusText = NonEditableText
        ElseIf TargetRole.Equals(TempRole) Then
            StatusText = UpToDateText
        Else
            StatusText = UnsavedChangesText
        End If
    End Sub

    Private Sub RaiseCommandChanged()
        ' Commands that are not RelayCommand instances are skipped, since only RelayCommand
        ' exposes RaiseCanExecuteChanged here.
        Dim tempCommand = TryCast(SaveRoleCommand, RelayCommand)
        If tempCommand IsNot Nothing Then
            tempCommand.RaiseCanExecuteChanged()
        End If
        tempCommand = TryCast(DeleteRoleCommand, RelayCommand)
        If tempCommand IsNot Nothing Then
            tempCommand.RaiseCanExecuteChanged()
        End If
        tempCommand = TryCast(CancelCommand, RelayCommand)
        If tempCommand IsNot Nothing Then
            tempCommand.RaiseCanExecuteChanged()
        End If
    End Sub

    ''' <summary>
    ''' Initializes the available permissions, and designates whether or not they are checked based
    ''' on whether or not the TargetRole has access to the given permission. In essence, making
    ''' the checkboxes appear filled-in or empty.
    ''' </summary>
    Private Sub LoadAvailablePermissions()
        AvailablePermissions = New ObservableCollection(Of PermissionVM)
        ' One item is created per permission in the global collection, ticked where TargetRole
        ' already holds it.
        For Each availablePermission In SpikemarkPermissions.PermissionsCollection.Values
            Dim hasPermission = TargetRole.Permissions.Contains(availablePermission)
            Dim permissionItem = New PermissionVM(availablePermission, hasPermission)
            ' The handler is attached after construction, so the initial ticked state does not
            ' count as an edit to TempRole.
            AddHandler permissionItem.PropertyChanged, AddressOf Me.OnPermissionVmChanged
            AvailablePermissions.Add(permissionItem)
        Next
    End Sub

    ''' <summary>
    ''' Reloads the permissions for the given TargetRole into their appropriate PermissionVM
    ''' objects in AvailablePermissions.
    ''' </summary>
    Private Sub ReloadPermissions()
        For Each permissionItem In AvailablePermissions
            Dim hasPermission = TargetRole.Permissions.Contains(permissionItem._permission)
            ' The setter notifies only on a real change, so only items whose state differs from
            ' TargetRole fire OnPermissionVmChanged and adjust TempRole.
            permissionItem.IsSelected = hasPermission
        Next
        SetStatusText()
    End Sub

    Public Sub UpdateRoleData(roleData As SpikemarkRole)
        ' Handlers are removed from the old objects first so they stop calling into this view
        ' model once replaced.
        RemoveHandler TargetRole.PropertyChanged, AddressOf Me.OnTargetRolePropertyChanged
        RemoveHandler TempRole.PropertyChanged, AddressOf Me.OnTempRolePropertyChanged
        TargetRole = New RoleDataVM(roleData)
        TempRole = TargetRole.Clone
        AddHandler TargetRole.PropertyChanged, AddressOf Me.OnTargetRolePropertyChanged
        AddHandler TempRole.PropertyChanged, AddressOf Me.OnTempRolePropertyChanged
        ReloadPermissions()
        RaiseCommandChanged()
    End Sub

#End Region 'Methods
End Class

''' <summary>
''' A checkbox item for a single permission, whose IsSelected changes are watched by EditableRoleVM.
''' </summary>
Public Class PermissionVM
    Inherits BaseViewModel

#Region "Variables & Properties"

    'Class-level
    Public Sub New(permission As Permission, isSelected As Boolean)
        MyBase.New
        _permission = permission
        ' The backing field is written directly, so building the item raises no change
        ' notification.
        _isSelected = isSelected
    End Sub

    Public ReadOnly Property Name As String
        Get
            Return _permission.Name
        End Get
    End Property
    Public Property IsSelected As Boolean
        Get
            Return _isSelected
        End Get
        Set(value As Boolean)
            If Not value = _isSelected Then
                _isSelected = value
                NotifyPropertyChanged("IsSelected")
            End If
        End Set
    End Property
    ''' <summary>
    ''' Public so that EditableRoleVM can add the exact permission instance to the role and remove
    ''' it again.
    ''' </summary>
    Public ReadOnly _permission As Permission
    Private _isSelected As Boolean

#End Region 'Variables & Properties

#Region "Delegates"
#End Region 'Delegates

#Region "Events"
#End Region 'Events

#Region "Methods"
#End Region 'Methods
End Class

''' <summary>
''' Holds an editable name and permission set for one role record, or an empty state when there is
''' none, and compares roles by content.
''' </summary>
Public Class RoleDataVM
    Inherits BaseViewModel

#Region "Variables & Properties"

    Public ReadOnly Property RoleData As SpikemarkRole
        Get
            Return _roleData
        End Get
    End Property
    Private _roleData As SpikemarkRole

    Public Property RoleName As String
        Get
            Return _roleName
        End Get
        Set(value As String)
            If value <> _roleName Then
                _roleName = value
                NotifyPropertyChanged("RoleName")
            End If
        End Set
    End Property
    Private _roleName As String
    Public Property Permissions As ObservableSet(Of Permission)
        Get
            Return _permissions
        End Get
        Set(value As ObservableSet(Of Permission))
            If value IsNot _permissions Then
                _permissions = value
                NotifyPropertyChanged("Permissions")
            End If
        End Set
    End Property
    Private _permissions As ObservableSet(Of Permission)

    Public ReadOnly Property IsDeletable As Boolean
        Get
            ' A role without a record is treated as neither deletable nor admin.
            If _roleData = Nothing Then
                Return False
            End If
            Return _roleData.Deletable
        End Get
    End Property
    Public ReadOnly Property IsAdmin As Boolean
        Get
            If _roleData = Nothing Then
                Return False
            End If
            Return _roleData.HasUniversalPermissions
        End Get
    End Property
    Public ReadOnly Property IsEmptyRole As Boolean
        Get
            Return _roleData = Nothing
        End Get
    End Property

    Public Sub New(roleData As SpikemarkRole)
        MyBase.New
        If roleData = Nothing Then
            ClearRole()
            Return
        End If

        _roleData = roleData
        Me.RoleName = roleData.Name
        ' The permissions are copied into a new set so that edits do not change the record until
        ' SaveChanges runs.
        Me.Permissions = New ObservableSet(Of Permission)
        For Each rolePermission In roleData.Permissions
            Me.Permissions.Add(rolePermission)
        Next
    End Sub
    Public Sub New()
        MyBase.New
        ClearRole()
    End Sub

#End Region 'Variables & Properties

#Region "Ctors"
#End Region 'Ctors

#Region "Delegates"
#End Region 'Delegates

#Region "Events"
#End Region 'Events

#Region "Methods"

    Public Sub SaveChanges()
        If _roleData = Nothing Then
            Return
        End If
        _roleData.Name = Me.RoleName
        ' The set is copied into a new list, so later edits to this view model do not reach the
        ' record until the next save.
        _roleData.Permissions = New List(Of Permission)(_permissions)
    End Sub
    ''' <summary>
    ''' Discards pending edits by reloading the name and permissions from the record; does nothing
    ''' for an empty role.
    ''' </summary>
    Public Sub ResetChanges()
        If _roleData = Nothing Then
            Return
        End If
        Me.RoleName = _roleData.Name
        Me.Permissions = New ObservableSet(Of Permission)
        For Each rolePermission In _roleData.Permissions
            Me.Permissions.Add(rolePermission)
        Next
    End Sub

    Public Sub UpdateRoleData(roleData As SpikemarkRole)
        ' Replaces the record and reloads the edit state from it.
        Me._roleData = roleData
        ResetChanges()
    End Sub

    Public Sub ClearRole()
        _roleData = Nothing
        RoleName = ""
        Permissions = New ObservableSet(Of Permission)
        ' RoleData and IsEmptyRole have no setters that notify, so they are announced here.
        NotifyPropertyChanged("RoleData")
        NotifyPropertyChanged("IsEmptyRole")
    End Sub
    ''' <summary>
    ''' The clone is built from the role record, not from this object's pending edits, so unsaved
    ''' changes are not carried over.
    ''' </summary>
    Public Function Clone() As RoleDataVM
        If _roleData = Nothing Then
            Return New RoleDataVM()
        Else
            Return New RoleDataVM(_roleData)
        End If
    End Function
    ''' <summary>
    ''' Copies only the name and permissions; the role record is left unchanged.
    ''' </summary>
    Public Sub CloneFrom(roleVM As RoleDataVM)
        Me.RoleName = roleVM.RoleName
        Me.Permissions = New ObservableSet(Of Permission)
        For Each rolePermission In roleVM.Permissions
            Me.Permissions.Add(rolePermission)
        Next
    End Sub

    Public Overrides Function Equals(obj As Object) As Boolean
        If obj Is Nothing OrElse Not TypeOf obj Is RoleDataVM Then
            Return False
        End If

        Dim otherRole = DirectCast(obj, RoleDataVM)
        ' Permissions are compared as sets, so two roles holding {A, B} and {B, A} compare
        ' equal. Two empty roles compare equal on their role data.
        Return Me.RoleName = otherRole.RoleName AndAlso Me.Permissions.Count = otherRole.Permissions.Count AndAlso Me.Permissions.All(Function(p) otherRole.Permissions.Contains(p)) AndAlso Me._roleData.GUID = otherRole._roleData.GUID
    End Function

    Public Overrides Function GetHashCode() As Integer
        ' Combines only fields that Equals also compares, so equal roles always hash alike.
        Return RoleName.GetHashCode Xor Me.Permissions.Count.GetHashCode Xor Me._roleData.GUID.GetHashCode
    End Function

    Public Overrides Function ToString() As String
        Return RoleName
    End Function

    Public Shared Operator =(roleData1 As RoleDataVM, roleData2 As RoleDataVM) As Boolean
        If roleData1 Is Nothing Then
            ' Two Nothing values are equal, and Nothing never equals an instance.
            Return roleData2 Is Nothing
        End If
        Return roleData1.Equals(roleData2)
    End Operator
    Public Shared Operator <>(roleData1 As RoleDataVM, roleData2 As RoleDataVM) As Boolean
        Return Not (roleData1 = roleData2)
    End Operator

#End Region 'Methods

End Class
End Namespace
