' Drives the create-account popup. It holds the entered username, password, role and force-reset
' flag, and checks the name against the AuthProvider singleton. It switches between a first-user
' layout, with the admin role fixed and no force-reset option, and a later-user layout, depending
' on whether any users exist. The create command takes the username from its command parameter and
' the password from CurrentPassword. On success it saves the provider and raises AccountCreated
' with the new name. Provider property changes re-run the layout choice and re-query the command's
' availability.
Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Input
Imports ZENLETIX.DataStructures
Imports Zenletix.SpikemarkCore
Imports Zenletix.SpikemarkCore.Auth.Roles
Imports Zenletix.SpikemarkWPF.Commands

Namespace ViewModels
Public Class CreateAccountVM
    Inherits BaseViewModel

    '=============== User data ===============
    Public Property CurrentPassword As String
    ''' <summary>
    ''' Every change re-runs validation and re-queries the create command, so ErrorMessage and the
    ''' button follow the typed name.
    ''' </summary>
    Public Property CurrentUsername As String
        Get
            Return _currentUsername
        End Get
        Set(value As String)
            If value <> _currentUsername Then
                _currentUsername = value
                NotifyPropertyChanged(NameOf(CurrentUsername))
                OnUsernameChanged()
            End If
        End Set
    End Property
    Public Property SelectedRole As String
        Get
            Return _selectedRole
        End Get
        Set(value As String)
            If value <> _selectedRole Then
                _selectedRole = value
                NotifyPropertyChanged(NameOf(SelectedRole))
            End If
        End Set
    End Property
    ''' <summary>
    ''' When the flag changes, PasswordEnabled is set to its opposite, so forcing a password reset
    ''' disables the password box.
    ''' </summary>
    Public Property ForceSetPassword As Boolean
        Get
            Return _forceSetPassword
        End Get
        Set(ByVal value As Boolean)
            If value <> _forceSetPassword Then
                _forceSetPassword = value
                PasswordEnabled = Not value
                NotifyPropertyChanged("ForceSetPassword")
            End If
        End Set
    End Property
    Public Property PasswordEnabled() As Boolean
        Get
            Return _passwordEnabled
        End Get
        Private Set(ByVal value As Boolean)
            If value <> _passwordEnabled Then
                _passwordEnabled = value
                NotifyPropertyChanged("PasswordEnabled")
            End If
        End Set
    End Property
    ''' <summary>
    ''' Holds role names only, built once in the constructor by LoadRoles.
    ''' </summary>
    Public Property AvailableRoles As ObservableCollection(Of String)
    Public Property RoleSelectionEnabled As Boolean
        Get
            Return _roleSelectionEnabled
        End Get
        Set(value As Boolean)
            If value <> _roleSelectionEnabled Then
                _roleSelectionEnabled = value
                NotifyPropertyChanged(NameOf(RoleSelectionEnabled))
            End If
        End Set
    End Property

    '=============== Error Messages ===============
    Public Property ErrorMessage() As String
        Get
            Return _errorMessage
        End Get
        Set(ByVal value As String)
            If value <> _errorMessage Then
                _errorMessage = value
                NotifyPropertyChanged(NameOf(ErrorMessage))
            End If
        End Set
    End Property
    ''' <summary>
    ''' Empty username error message
    ''' </summary>
    Public Const EmptyUsernameMessage = "Username cannot be empty."

    ''' <summary>
    ''' User already exists error message
    ''' </summary>
    Public Const UserExistsMessage = "Username already exists."

    ''' <summary>
    ''' Unknown error message
    ''' </summary>
    Public Const UnknownErrorMessage As String = "Error creating user. Please try again."

    '=============== Popup GUI properties ===============
    Public Property Instructions As String
        Get
            Return _instructions
        End Get
        Set(ByVal value As String)
            If value <> _instructions Then
                _instructions = value
                NotifyPropertyChanged(NameOf(Instructions))
            End If
        End Set
    End Property
    ''' <summary>
    ''' The visibility of the Force Change Password 
    ''' field.
    ''' </summary>
    Public Property ForceSetPasswordVisibility As Visibility
        Get
            Return _forceSetPasswordVisibility
        End Get
        Private Set(ByVal value As Visibility)
            If value <> _forceSetPasswordVisibility Then
                _forceSetPasswordVisibility = value
                NotifyPropertyChanged("ForceSetPasswordVisibility")
            End If
        End Set
    End Property
    ''' <summary>
    ''' The number of grid cells the password box spans
    ''' horizontally in the Create Account display. 
    ''' </summary>
    Public Property PasswordBoxColumnSpan As Integer
        Get
            Return _passwordBoxColumnSpan
        End Get
        Private Set(ByVal value As Integer)
            If value <> _passwordBoxColumnSpan Then
                _passwordBoxColumnSpan = value
                NotifyPropertyChanged("PasswordBoxColumnSpan")
            End If
        End Set
    End Property
    ''' <summary>
    ''' Instructions for the first user.
    ''' </summary>
    Public Const FirstUserInstructions As String = "Please enter your details to create a new admin account."
    ''' <summary>
    ''' Instructions for the second and onwards users.
    ''' </summary>
    Public Const SecondaryUserInstructions As String = "Please enter the details for the new user account."

    '=============== Events & Commands ===============
    Public Event AccountCreated As EventHandler(Of String)

    ''' <summary>
    ''' Assigned first in the constructor, because the command, LoadRoles, SetupPopup and validation
    ''' all read it.
    ''' </summary>
    Public Property AuthProvider As AuthProvider
    Public Property CreateAccountCommand As ICommand

    ''' <summary>
    ''' Setting CurrentUsername and then calling CheckUserValidity directly makes the empty-name
    ''' message show from the start. PropertyChangedEventManager subscribes weakly, so the singleton
    ''' provider does not keep this object alive. String.Empty subscribes to every property name.
    ''' </summary>
    Public Sub New()
        MyBase.New(False)
        Me.AuthProvider = AuthProvider.Instance
        CreateAccountCommand = New RelayCommand(AddressOf CreateAccount, AddressOf CanCreateAccount, Nothing)
        AuthProvider = AuthProvider.Instance
        LoadRoles()
        SetupPopup()
        CurrentUsername = ""
        CheckUserValidity()
        PropertyChangedEventManager.AddHandler(AuthProvider, AddressOf OnAuthProviderPropertyChanged, String.Empty)
    End Sub

    ''' <summary>
    ''' On failure the cause is worked out afterwards: a blank name first, then an existing name,
    ''' otherwise the generic message. On success the provider's Save runs before AccountCreated is
    ''' raised.
    ''' </summary>
    Private Sub CreateAccount(param As LoginVM.LoginInfo)
        'Create user
        Dim success = AuthProvider.CreateAccount(param.Username, CurrentPassword, SelectedRole, ForceSetPassword)
        If Not success Then
            If String.IsNullOrWhiteSpace(param.Username) Then
                ErrorMessage = EmptyUsernameMessage
            ElseIf AuthProvider.GetUser(param.Username) <> Nothing Then
                ErrorMessage = UserExistsMessage
            Else
                ' this should not occur
                ErrorMessage = UnknownErrorMessage
            End If
        Else
            AuthProvider.Save()
            RaiseEvent AccountCreated(Me, param.Username)
        End If
    End Sub

    ''' <summary>
    ''' Example: with no users, a name alice that is not found gives True whatever IsAdmin is. Once
    ''' users exist, the same name needs IsAdmin.
    ''' </summary>
    Private Function CanCreateAccount(param As LoginVM.LoginInfo) As Boolean
        ' Accounts can be created in the following areas:
        ' 1. When no user accounts exist in the database.
        ' 2. When the current user has admin permissions.
        '
        ' We must always prevent the creation of two accounts with
        ' the same username.
        Dim invalidUsername As Boolean = String.IsNullOrWhiteSpace(param.Username)
        Dim userExists As Boolean = AuthProvider.GetUser(param.Username) <> Nothing
        Return Not invalidUsername AndAlso
               Not userExists AndAlso
               (AuthProvider.IsAdmin OrElse AuthProvider.NoUsersExist)
    End Function

    ''' <summary>
    ''' TryCast is used because the property is typed ICommand and RaiseCanExecuteChanged exists on
    ''' RelayCommand. A NoUsersExist change, such as the first account being created, also switches
    ''' the popup layout.
    ''' </summary>
    Private Sub OnAuthProviderPropertyChanged(sender As Object, e As PropertyChangedEventArgs)
        Dim command = TryCast(Me.CreateAccountCommand, RelayCommand)
        'Enable/disable account creation
        If e.PropertyName = "AuthenticationRequired" Or
            e.PropertyName = "IsAdmin" Then
            If Not command Is Nothing Then command.RaiseCanExecuteChanged()
        End If

        'Enable/disable intro popup with create account dialog (first user creation)
        If e.PropertyName = "NoUsersExist" Then
            SetupPopup()
            If Not command Is Nothing Then command.RaiseCanExecuteChanged()
        End If
    End Sub

    Private Sub OnUsernameChanged()
        CheckUserValidity()
        Dim command = TryCast(Me.CreateAccountCommand, RelayCommand)
        If Not command Is Nothing Then command.RaiseCanExecuteChanged()
    End Sub

    ''' <summary>
    ''' Sets only ErrorMessage; whether the command can run is decided separately by
    ''' CanCreateAccount.
    ''' </summary>
    Private Sub CheckUserValidity()
        If String.IsNullOrEmpty(CurrentUsername) Then
            ErrorMessage = EmptyUsernameMessage
        ElseIf AuthProvider.GetUser(CurrentUsername) <> Nothing Then
            ErrorMessage = UserExistsMessage
        Else
            ErrorMessage = ""
        End If
    End Sub

    Private Sub SetupPopup()
        If AuthProvider.NoUsersExist Then
            SetupFirstUserPopup()
        Else
            SetupSecondaryUserPopup()
        End If
    End Sub

    ''' <summary>
    ''' PasswordEnabled is set directly because the ForceSetPassword setter updates it only when the
    ''' flag changes. This ensures it is True even if the flag was already False. The password box
    ''' spans two columns while the force option is collapsed.
    ''' </summary>
    Private Sub SetupFirstUserPopup()
        SelectedRole = AuthProvider.RoleManager.AdminRole.Name
        Instructions = FirstUserInstructions
        ForceSetPasswordVisibility = Visibility.Collapsed
        PasswordBoxColumnSpan = 2
        ForceSetPassword = False
        PasswordEnabled = True
        RoleSelectionEnabled = False
    End Sub

    ''' <summary>
    ''' Starts on the default role, with role choice enabled and the force option visible, so the
    ''' password box spans one column.
    ''' </summary>
    Private Sub SetupSecondaryUserPopup()
        SelectedRole = AuthProvider.RoleManager.DefaultRole.Name
        Instructions = SecondaryUserInstructions
        ForceSetPasswordVisibility = Visibility.Visible
        PasswordBoxColumnSpan = 1
        ForceSetPassword = False
        PasswordEnabled = True
        RoleSelectionEnabled = True
    End Sub

    ''' <summary>
    ''' Projects each role entry in the manager's dictionary to its Name.
    ''' </summary>
    Private Sub LoadRoles()
        Dim roles As ObservableDictionary(Of String, SpikemarkRole) = AuthProvider.RoleManager.Items
        AvailableRoles = New ObservableCollection(Of String)(From roleKvp In roles
                          Select roleKvp.Value.Name)
    End Sub

    Private _currentUsername As Object
    Private _selectedRole As String
    Private _forceSetPassword As Boolean
    Private _passwordEnabled As Boolean
    Private _roleSelectionEnabled As Object
    Private _errorMessage As String
    Private _instructions As String
    ''' <summary>
    ''' Initial values that apply before SetupPopup; the constructor's SetupPopup call overrides
    ''' both.
    ''' </summary>
    Private _forceSetPasswordVisibility As Visibility = Visibility.Visible
    Private _passwordBoxColumnSpan As Integer = 2

End Class
End Namespace
