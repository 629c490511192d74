' Edits one user through a working copy: TargetUser holds the user as last committed, TempUser is
' a clone the editor binds to, and HasUnsavedChanges compares the two. Property changes on either
' copy, and the AuthProvider's UserChanged event, all lead to the same refresh, which re-notifies
' the derived properties, re-evaluates the commands' CanExecute and recomputes StatusText.
' Selecting the user replaces TempUser with a fresh clone and points the shared editor control at
' this instance. Saving commits TempUser, makes a clone of it the new target and forwards the data
' to the shared UserManager when one is set. Deleting only raises DeleteUserEvent for a listener
' to handle.
Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.Windows.Input
Imports Zenletix.SpikemarkCore
Imports Zenletix.SpikemarkCore.Auth
Imports Zenletix.SpikemarkCore.Auth.Aspects
Imports Zenletix.SpikemarkCore.Auth.Permissions
Imports Zenletix.SpikemarkCore.Auth.Roles
Imports Zenletix.SpikemarkWPF.Commands
Imports Zenletix.SpikemarkWPF.Controls.UserManagement

Namespace ViewModels.Auth

    Public Class EditableUserVM
        Inherits BaseViewModel

        ''' <summary>
        ''' Shared by every instance; selecting any user rebinds this one control, so it shows
        ''' whichever view model was selected last.
        ''' </summary>
        Public Shared Property UserEditor As UserEditingControl
        Public Shared Property AvailableRoles As ObservableCollection(Of SpikemarkRole)
        Public Shared Property UserManager As IUserManager

        'Placeholder Constants
        Public Shared UnsavedChangesText = "Unsaved changes"
        Public Shared UpToDateText = "No changes to save"
        Public Shared CurrentUserText = "Cannot edit currently logged in user."

        'Properties
        Public Property StatusText As String
            Get
                Return _statusText
            End Get
            Set(ByVal value As String)
                If value = _statusText Then Exit Property
                _statusText = value
                NotifyPropertyChanged(NameOf(StatusText))
            End Set
        End Property
        Private _statusText As String

        Public Property TargetUser As UserDataVM
            Get
                Return _targetUser
            End Get
            Protected Set(value As UserDataVM)
                If value Is _targetUser Then Exit Property
                _targetUser = value
                NotifyPropertyChanged(NameOf(TargetUser))
            End Set
        End Property
        Private _targetUser As UserDataVM

        Public Property TempUser As UserDataVM
            Get
                Return _tempUser
            End Get
            Set(value As UserDataVM)
                If value Is _tempUser Then Exit Property
                _tempUser = value
                NotifyPropertyChanged(NameOf(TempUser))
            End Set
        End Property
        Private _tempUser As UserDataVM

        Public ReadOnly Property HasUnsavedChanges As Boolean
            Get
                ' Depends on UserDataVM's Equals, so it reports a difference only for fields that
                ' Equals compares.
                Return Not TempUser.Equals(TargetUser)
            End Get
        End Property

        Public ReadOnly Property IsReadOnly As Boolean
            Get
                ' Read-only when there is no target, the target is the empty user, or the target
                ' is the logged-in principal, so an administrator cannot edit their own account
                ' here.
                Return TargetUser Is Nothing Or TargetUser.IsEmptyUser _
                    Or TargetUser.UserName = AuthProvider.Instance.CurrentPrincipal.Identifier
            End Get
        End Property

        'Commands
        Public Property UserSelectedCommand As ICommand
        Public Property SaveUserCommand As ICommand
        Public Property DeleteUserCommand As ICommand
        Public Property CancelUserCommand As ICommand

        'Events
        Public Event DeleteUserEvent As EventHandler

        'Constructors
        Public Sub New(targetUser As UserDataVM)
            MyBase.New()
            ' Both copies must be assigned before SetStatusText runs, because it reads
            ' TargetUser.IsEmptyUser and compares TempUser with TargetUser.
            Me.TargetUser = targetUser
            TempUser = targetUser.Clone
            SetStatusText()
            ' Handlers are attached to these specific instances, so every later swap of either
            ' copy must detach from the old object and attach to the new one.
            AddHandler targetUser.PropertyChanged, AddressOf OnTargetUserPropertyChanged
            AddHandler TempUser.PropertyChanged, AddressOf OnTempUserPropertyChanged

            AddHandler AuthProvider.Instance.UserChanged, AddressOf OnUserChanged

            ' Created last; RaiseAllCanExecuteChanged tolerates commands that are not yet set.
            InitializeCommands()
        End Sub

        'Methods
        Private Sub InitializeCommands()
            UserSelectedCommand = New RelayCommand(AddressOf OnUserSelectedExecute, Nothing, Nothing)
            SaveUserCommand = New RelayCommand(AddressOf OnSaveUserExecute, AddressOf CanExecuteSaveUser, Nothing)
            DeleteUserCommand = New RelayCommand(AddressOf OnDeleteUserExecute, AddressOf CanExecuteDeleteUser, Nothing)
            CancelUserCommand = New RelayCommand(AddressOf OnCancelUserExecute, AddressOf CanExecuteCancelUser, Nothing)
        End Sub

        Private Function CanExecuteSaveUser() As Boolean
            ' Cancel uses the same rule: nothing to save or discard unless the user is editable
            ' and the two copies differ.
            Return Not IsReadOnly And HasUnsavedChanges
        End Function

        Private Function CanExecuteDeleteUser() As Boolean
            Return Not IsReadOnly
        End Function

        Private Function CanExecuteCancelUser() As Boolean
            Return Not IsReadOnly And HasUnsavedChanges
        End Function

        <AuthorizationAspect(AdminOnly:=True)>
        Private Sub OnUserSelectedExecute()
            ' Detached before replacing so the discarded clone can no longer trigger refreshes.
            RemoveHandler TempUser.PropertyChanged, AddressOf OnTempUserPropertyChanged
            TempUser = TargetUser.Clone
            AddHandler TempUser.PropertyChanged, AddressOf OnTempUserPropertyChanged
            ' Assigning TempUser notifies only TempUser, so the derived flag and the command
            ' states are raised explicitly.
            NotifyPropertyChanged(NameOf(HasUnsavedChanges))
            RaiseAllCanExecuteChanged()
            SetStatusText()

            If UserEditor IsNot Nothing Then
                UserEditor.DataContext = Me
            End If
        End Sub

        <AuthorizationAspect(AdminOnly:=True)>
        Private Sub OnSaveUserExecute()
            ' Changes are committed on TempUser first, so the clone that becomes TargetUser
            ' carries the saved state.
            TempUser.SaveChanges()
            RemoveHandler TargetUser.PropertyChanged, AddressOf OnTargetUserPropertyChanged
            ' The target becomes a clone rather than TempUser itself, so the two remain separate
            ' objects and HasUnsavedChanges keeps comparing a working copy against a committed
            ' one.
            TargetUser = TempUser.Clone
            AddHandler TargetUser.PropertyChanged, AddressOf OnTargetUserPropertyChanged

            If UserManager IsNot Nothing Then
                UserManager.UpdateUser(TempUser.UserData)
            End If

            NotifyPropertyChanged(NameOf(HasUnsavedChanges))
            RaiseAllCanExecuteChanged()
            SetStatusText()
        End Sub

        <AuthorizationAspect(AdminOnly:=True)>
        Private Sub OnDeleteUserExecute()
            RaiseEvent DeleteUserEvent(Me, EventArgs.Empty)
        End Sub

        <AuthorizationAspect(AdminOnly:=True)>
        Private Sub OnCancelUserExecute()
            ' Only the status is refreshed directly here; any other refresh relies on TempUser
            ' raising PropertyChanged during the reset.
            TempUser.ResetChanges()
            SetStatusText()
        End Sub

        Private Sub OnTargetUserPropertyChanged(sender As Object, e As PropertyChangedEventArgs)
            NotifyPropertyChanged(NameOf(TargetUser))
            NotifyPropertyChanged(NameOf(HasUnsavedChanges))
            RaiseAllCanExecuteChanged()
            SetStatusText()
        End Sub

        Private Sub OnTempUserPropertyChanged(sender As Object, e As PropertyChangedEventArgs)
            NotifyPropertyChanged(NameOf(TempUser))
            NotifyPropertyChanged(NameOf(HasUnsavedChanges))
            RaiseAllCanExecuteChanged()
            SetStatusText()
        End Sub

        ''' <summary>
        ''' UserSelectedCommand is left out because it has no CanExecute predicate.
        ''' </summary>
        Private Sub RaiseAllCanExecuteChanged()
            'Kinda stupid, but oh well...
            Dim command = TryCast(SaveUserCommand, RelayCommand)
            If command IsNot Nothing Then Call command.RaiseCanExecuteChanged()

            command = TryCast(DeleteUserCommand, RelayCommand)
            If command IsNot Nothing Then Call command.RaiseCanExecuteChanged()

            command = TryCast(CancelUserCommand, RelayCommand)
            If command IsNot Nothing Then Call command.RaiseCanExecuteChanged()
        End Sub

        Private Sub OnUserChanged()
            ' A login change can flip IsReadOnly, since that property compares the target against
            ' the current principal.
            NotifyPropertyChanged(NameOf(IsReadOnly))
            NotifyPropertyChanged(NameOf(HasUnsavedChanges))
            RaiseAllCanExecuteChanged()
            SetStatusText()
        End Sub

        Private Sub SetStatusText()
            ' Checked before IsReadOnly, which is also true for the empty user; without this order
            ' an empty selection would show the current-user message.
            If TargetUser.IsEmptyUser Then StatusText = "No user selected." : Exit Sub
            If IsReadOnly Then StatusText = CurrentUserText : Exit Sub
            If HasUnsavedChanges Then StatusText = UnsavedChangesText : Exit Sub

            StatusText = UpToDateText
        End Sub

    End Class

End Namespace
