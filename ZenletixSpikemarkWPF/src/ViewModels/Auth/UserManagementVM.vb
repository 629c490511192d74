' Shows the users from the user manager as editable wrappers and tracks which one the shared user
' editor displays. The constructor sets static values on EditableUserVM before wrapping users and
' starts with a blank selection. Each wrapper's DeleteUserEvent goes to OnUserDeleted, which
' removes the user and moves the selection to a neighbour. After the create-account dialog closes,
' changes are saved, users reloaded and the last real user reselected by name.
Imports System.Collections.ObjectModel
Imports System.Windows.Input
Imports Zenletix.SpikemarkCore
Imports Zenletix.SpikemarkCore.Auth.Roles
Imports Zenletix.SpikemarkWPF.Commands

Namespace ViewModels.Auth
Public Class UserManagementVM
    Inherits BaseViewModel
    Public ReadOnly Property BackingUserManager As IUserManager
        Get
            Return AuthProvider.Instance.UserManager
        End Get
    End Property
    Public ReadOnly Property BackingRoleManager As IRoleManager
        Get
            Return AuthProvider.Instance.RoleManager
        End Get
    End Property

    Private _selectedUser As EditableUserVM
    Public Property SelectedUser As EditableUserVM
        Get
            Return _selectedUser
        End Get
        Set(value As EditableUserVM)
            If value IsNot _selectedUser Then
                _selectedUser = value
                ' Only real users are remembered, so selecting the blank placeholder keeps the
                ' previous name for SelectUser.
                If value IsNot Nothing AndAlso value.TargetUser IsNot Nothing AndAlso value.TargetUser.IsEmptyUser = False Then
                    Me._lastSelectedUsername = value.TargetUser.UserName
                End If
                ' The editor is shared across instances; every selection, including Nothing,
                ' becomes its DataContext.
                EditableUserVM.UserEditor.DataContext = value
                NotifyPropertyChanged("SelectedUser")
            End If
        End Set
    End Property
    Private _lastSelectedUsername As String = ""

    Private _OpenCreateAccountCommand As ICommand
    Public Property OpenCreateAccountCommand As ICommand
        Get
            Return Me._OpenCreateAccountCommand
        End Get
        Set(value As ICommand)
            Me._OpenCreateAccountCommand = value
        End Set
    End Property

    Public Sub New()
        MyBase.New()
        OpenCreateAccountCommand = New RelayCommand(Sub() OpenCreateAccountWindow(), Nothing, Nothing)
        Users = New ObservableCollection(Of EditableUserVM)
        ' Set before LoadUsers so it is in place before any wrapper is created.
        EditableUserVM.UserManager = BackingUserManager
        Me.LoadUsers()
        Me.LoadRoles()
        SelectedUser = New EditableUserVM(New UserDataVM())
    End Sub

    Private _Users As ObservableCollection(Of EditableUserVM)
    Public Property Users As ObservableCollection(Of EditableUserVM)
        Get
            Return Me._Users
        End Get
        Set(value As ObservableCollection(Of EditableUserVM))
            Me._Users = value
        End Set
    End Property

    Public Sub LoadUsers()
        ' Handlers are detached before clearing so discarded wrappers no longer reach
        ' OnUserDeleted.
        For Each editableUser In Users
            RemoveHandler editableUser.DeleteUserEvent, AddressOf OnUserDeleted
        Next
        Users.Clear()
        BackingUserManager.LoadFromSource()
        For Each user In BackingUserManager.Users.Values
            Dim newUser As New EditableUserVM(New UserDataVM(user))
            AddHandler newUser.DeleteUserEvent, AddressOf OnUserDeleted
            Users.Add(newUser)
        Next
    End Sub

    Public Sub SaveToSource()
        BackingUserManager.SaveToSource()
    End Sub

    Private Sub OnUserDeleted(sender As Object, e As EventArgs)
        Dim deletedUser As EditableUserVM = DirectCast(sender, EditableUserVM)
        ' Taken before removal; this index decides the next selection.
        Dim deletedUserIndex As Integer = Users.IndexOf(deletedUser)
        RemoveHandler deletedUser.DeleteUserEvent, AddressOf OnUserDeleted
        Users.Remove(deletedUser)
        BackingUserManager.RemoveUser(deletedUser.TargetUser.UserName)
        deletedUser.TempUser.ClearUser()
        deletedUser.TargetUser.ClearUser()
        ' With users a, b, c: deleting b (index 1) selects a; deleting a (index 0) selects b, now
        ' first; deleting the only user, or one not found (index -1), selects a blank user.
        If deletedUserIndex = 0 And Users.Count > 0 Then
            SelectedUser = Users.ElementAt(0)
        ElseIf deletedUserIndex > 0 Then
            SelectedUser = Users.ElementAt(deletedUserIndex - 1)
        Else
            SelectedUser = New EditableUserVM(New UserDataVM())
        End If
    End Sub

    Private Sub LoadRoles()
        EditableUserVM.AvailableRoles = New ObservableCollection(Of SpikemarkRole)(AuthProvider.Instance.RoleManager.Items.Values)
    End Sub

    Private Sub OpenCreateAccountWindow()
        Dim createAccountPopUp As New CreateAccountPopup()
        Dim accountVM = createAccountPopUp.CreateAccountVM
        ' ShowDialog blocks until the popup closes, so saving and reloading run after any account
        ' it created.
        createAccountPopUp.ShowDialog()
        SaveToSource()
        LoadUsers()
        SelectUser(_lastSelectedUsername)
    End Sub

    Private Sub SelectUser(username As String)
        ' Matched by user name because the reloaded list holds new wrapper objects.
        Dim usermatch As EditableUserVM = Users.FirstOrDefault(Function(u) u.TargetUser.UserName = username)
        If usermatch IsNot Nothing Then
            SelectedUser = usermatch
        End If
        ' With no match the current selection is kept; a blank user is used only when there is no
        ' selection at all.
        If SelectedUser Is Nothing Then
            SelectedUser = New EditableUserVM(New UserDataVM())
        End If
    End Sub
End Class
End Namespace
