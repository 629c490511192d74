' Keeps an observable list of editable role view models in step with the role manager held by the
' auth provider, and exposes selection, deletion and role creation to the UI. The constructor
' fills the list from the manager and then subscribes to the manager's item collection. From then
' on, additions, removals, replacements and resets there are mirrored into Roles. Each role view
' model's delete event removes its role from the manager, and the selection is then moved to a
' neighbour. Creating a role goes through a modal dialog, after which the manager is saved.
Imports Zenletix.SpikemarkCore.Auth.Roles
Imports System.Collections.ObjectModel
Imports Zenletix.SpikemarkWPF.Commands
Imports System.Collections.Specialized
Imports System.Windows.Input

Namespace ViewModels.Auth.Roles

    Public Class RoleManagementVM
        Inherits BaseViewModel

        Public ReadOnly Property BackingRoleManager As IRoleManager
            Get
                ' Read fresh from the provider singleton on every access, so all members here work
                ' against that one shared manager.
                Return Zenletix.SpikemarkCore.AuthProvider.Instance.RoleManager
            End Get
        End Property

        Private _selectedRole As EditableRoleVM
        Public Property SelectedRole As EditableRoleVM
            Get
                Return _selectedRole
            End Get
            Set(value As EditableRoleVM)
                If value IsNot _selectedRole Then
                    _selectedRole = value
                    ' The role editor is shared and static, so changing the selection also rebinds
                    ' it to show the newly selected role.
                    EditableRoleVM.RoleEditor.DataContext = value
                    NotifyPropertyChanged("SelectedRole")
                End If
            End Set
        End Property

        Private _createRoleVM As CreateRoleVM
        Public Property CreateRoleVM As CreateRoleVM
            Get
                Return _createRoleVM
            End Get
            Set(value As CreateRoleVM)
                If value IsNot _createRoleVM Then
                    _createRoleVM = value
                    NotifyPropertyChanged("CreateRoleVM")
                End If
            End Set
        End Property

        ''' <summary>
        ''' The command parameter is ignored; executing always opens the creation dialog.
        ''' </summary>
        Public Property OpenCreateRoleCommand As ICommand = New RelayCommand(Sub(a)
                                                                                 OpenCreateRoleWindow()
                                                                             End Sub, Nothing, Nothing)

        Public Property Roles As ObservableCollection(Of EditableRoleVM)

        Public Sub New()
            MyBase.New(False)
            Roles = New ObservableCollection(Of EditableRoleVM)()
            CreateRoleVM = New CreateRoleVM()
            ' Subscription to the manager happens only after this load, so change notifications
            ' raised by the initial load never reach OnRolesCollectionChanged.
            LoadRoles()
            ' The starting selection is a blank role that is not part of Roles.
            SelectedRole = New EditableRoleVM(New RoleDataVM())

            AddHandler BackingRoleManager.Items.CollectionChanged, AddressOf OnRolesCollectionChanged
        End Sub

        Public Sub LoadRoles()
            EditableRoleVM.RoleManager = BackingRoleManager
            CreateRoleVM.RoleManager = BackingRoleManager
            ' Handlers are detached before clearing so discarded view models no longer call
            ' OnRoleDeleted.
            If Roles.Count > 0 Then
                For Each curRoleVM As EditableRoleVM In Roles
                    RemoveHandler curRoleVM.DeleteRoleEvent, AddressOf OnRoleDeleted
                Next
                Roles.Clear()
            End If
            BackingRoleManager.LoadFromSource()
            For Each role As SpikemarkRole In BackingRoleManager.Items.Values
                Dim roleVM As New EditableRoleVM(New RoleDataVM(role))
                AddHandler roleVM.DeleteRoleEvent, AddressOf OnRoleDeleted
                Roles.Add(roleVM)
            Next
        End Sub

        Public Sub SaveToSource()
            BackingRoleManager.SaveToSource()
        End Sub

        Private Sub OnRoleDeleted(sender As Object, e As EventArgs)
            Dim roleVM = CType(sender, EditableRoleVM)
            ' The index is taken before the manager removal, because that removal may shrink Roles
            ' through the sync handler. Roles.Count below is therefore read after the removal.
            Dim index = Roles.IndexOf(roleVM)
            BackingRoleManager.RemoveItemByName(roleVM.TargetRole.RoleName)
            ' Example: deleting index 2 of four roles selects Roles(1), the role just before it.
            ' Deleting index 0 selects the new first role if any remain. Otherwise, including a
            ' role not found (-1), a blank role is selected.
            If index = 0 And Roles.Count > 0 Then
                SelectedRole = Roles(0)
            ElseIf index > 0 Then
                SelectedRole = Roles(index - 1)
            Else
                SelectedRole = New EditableRoleVM(New RoleDataVM())
            End If
        End Sub

        ''' <summary>
        ''' Handles the sync between the BackingRoleManager and the ViewModels.
        ''' </summary>
        Private Sub OnRolesCollectionChanged(sender As Object, e As NotifyCollectionChangedEventArgs)
            ' A reset only empties Roles; it does not rebuild the list.
            If e.Action = NotifyCollectionChangedAction.Reset Then
                For Each curRoleVM As EditableRoleVM In Roles
                    RemoveHandler curRoleVM.DeleteRoleEvent, AddressOf OnRoleDeleted
                Next
                Roles.Clear()
            ElseIf e.Action = NotifyCollectionChangedAction.Replace Then
                Dim updatedRole = e.NewItems.Cast(Of SpikemarkRole)().First()
                ' Replaced roles are matched by name and updated in place, so the existing view
                ' model and any selection of it survive.
                Dim roleVMToUpdate As EditableRoleVM = Roles.FirstOrDefault(Function(x) x.TargetRole.RoleName = updatedRole.Name)
                If roleVMToUpdate IsNot Nothing Then
                    roleVMToUpdate.UpdateRoleData(updatedRole)
                End If
            Else
                If e.NewItems IsNot Nothing Then
                    ' Added and removed entries arrive as key/value pairs, and only the role
                    ' values are kept.
                    Dim newSRoles As List(Of SpikemarkRole) = e.NewItems.Cast(Of KeyValuePair(Of String, SpikemarkRole)).Select(Function(x) x.Value).ToList()
                    Dim newRoleVMs As List(Of EditableRoleVM) = newSRoles.Select(Function(role) New EditableRoleVM(New RoleDataVM(role))).ToList()

                    For Each nrvm In newRoleVMs
                        AddHandler nrvm.DeleteRoleEvent, AddressOf OnRoleDeleted
                        Roles.Add(nrvm)
                    Next
                End If

                If e.OldItems IsNot Nothing Then
                    Dim oldSRoles As List(Of SpikemarkRole) = e.OldItems.Cast(Of KeyValuePair(Of String, SpikemarkRole)).Select(Function(x) x.Value).ToList()
                    Dim currentRoles As List(Of EditableRoleVM) = Roles.ToList()

                    ' Old roles are matched to view models by name; roles with no view model are
                    ' dropped rather than causing a failed removal.
                    Dim oldRoleVMs = oldSRoles.Select(Function(role) currentRoles.Find(Function(roleVM) roleVM.TargetRole.RoleName = role.Name)).
                        Where(Function(roleVM) roleVM IsNot Nothing).ToList()

                    For Each oldRoleVM In oldRoleVMs
                        Roles.Remove(oldRoleVM)
                        RemoveHandler oldRoleVM.DeleteRoleEvent, AddressOf OnRoleDeleted
                    Next
                End If
            End If
        End Sub

        Private Sub OpenCreateRoleWindow()
            Dim dialog As New CreateRolePopup(Me.CreateRoleVM)
            dialog.ShowDialog()
            ' Saving happens after the modal dialog closes, whether or not a role was created.
            SaveToSource()
        End Sub

    End Class

End Namespace
