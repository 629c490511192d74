' Mirrors the shared AuthProvider's authentication state into bindable properties for the toolbar
' and the login, logout and create-account popups. PopulateUserInfoFromProvider copies the current
' principal, login state, auth setting and user count from the provider. It runs once at
' construction and again on every UserChanged event; provider NoUsersExist changes are copied
' separately. Two commands turn authentication on or off. Each asks for confirmation, saves the
' new strategy through the provider and raises AuthStrategyChanged, leaving the restart to whoever
' handles that event.
Imports System.ComponentModel
Imports System.Windows
Imports ZENLETIX.Logging
Imports Zenletix.SpikemarkCore
Imports Zenletix.SpikemarkWPF.Commands

Namespace ViewModels.Auth
Public Class AuthenticationVM
    Inherits BaseViewModel

    ''' <summary>
    ''' Raised only after the user answers Yes and the new strategy has been saved, for both
    ''' enabling and disabling authentication.
    ''' </summary>
    Public Event AuthStrategyChanged As EventHandler

    ''' <summary>
    ''' Auth Provider for getting user data.
    ''' </summary>
    Public Property AuthProvider As AuthProvider = AuthProvider.Instance

    'VMs used for Login, Logout, and CreateAccount popups
    Public Property LoginVM As LoginVM = New LoginVM()
    Public Property LogoutVM As LogoutVM = New LogoutVM()
    Public Property CreateAccountVM As CreateAccountVM = New CreateAccountVM()

    Private _currentUser As SpikemarkPrincipalVM
    ''' <summary>
    ''' The setter compares by reference, so each new SpikemarkPrincipalVM built by
    ''' PopulateUserInfoFromProvider raises notifications. It also notifies CurrentUserName and
    ''' CurrentUserRole because both are computed from it.
    ''' </summary>
    Public Property CurrentUser As SpikemarkPrincipalVM
        Get
            Return _currentUser
        End Get
        Set(ByVal value As SpikemarkPrincipalVM)
            If Not value Is _currentUser Then
                _currentUser = value
                NotifyPropertyChanged("CurrentUser")
                NotifyPropertyChanged("CurrentUserName")
                NotifyPropertyChanged("CurrentUserRole")
            End If
        End Set
    End Property

    Private _hasUniversalPermissions As Boolean
    Public Property HasUniversalPermissions As Boolean
        Get
            Return _hasUniversalPermissions
        End Get
        Set(ByVal value As Boolean)
            If value <> _hasUniversalPermissions Then
                _hasUniversalPermissions = value
                NotifyPropertyChanged("HasUniversalPermissions")
            End If
        End Set
    End Property

    Private _isLoggedIn As Boolean
    Public Property IsLoggedIn As Boolean
        Get
            Return _isLoggedIn
        End Get
        Set(ByVal value As Boolean)
            If value <> _isLoggedIn Then
                _isLoggedIn = value
                NotifyPropertyChanged("IsLoggedIn")
            End If
        End Set
    End Property

    Private _isAuthEnabled As Boolean
    ''' <summary>
    ''' A change also notifies CanCreateAccount and CanLogin, since both read this flag.
    ''' </summary>
    Public Property IsAuthEnabled As Boolean
        Get
            Return _isAuthEnabled
        End Get
        Set(ByVal value As Boolean)
            If value <> _isAuthEnabled Then
                _isAuthEnabled = value
                NotifyPropertyChanged("IsAuthEnabled")
                NotifyPropertyChanged("CanCreateAccount")
                NotifyPropertyChanged("CanLogin")
            End If
        End Set
    End Property

    Private _noUsersExist As Boolean
    ''' <summary>
    ''' The setter notifies CanLogin but not CanCreateAccount; HandleUserChanged raises the latter
    ''' itself.
    ''' </summary>
    Public Property NoUsersExist As Boolean
        Get
            Return _noUsersExist
        End Get
        Set(ByVal value As Boolean)
            If value <> _noUsersExist Then
                _noUsersExist = value
                NotifyPropertyChanged("NoUsersExist")
                NotifyPropertyChanged(NameOf(CanLogin))
            End If
        End Set
    End Property

    ''' <summary>
    ''' True only when authentication is on, nobody is logged in and at least one user exists. The
    ''' IsLoggedIn setter does not notify this property, so HandleUserChanged raises it after a
    ''' login or logout.
    ''' </summary>
    Public ReadOnly Property CanLogin As Boolean
        Get
            Return IsAuthEnabled And Not IsLoggedIn And Not NoUsersExist
        End Get
    End Property

    ''' <summary>
    ''' Reads AuthenticationEnabled live from the provider's strategy rather than IsAuthEnabled. For
    ''' example, a principal named alice with auth enabled gives "User: alice", while a missing user
    ''' or disabled auth gives "User: -".
    ''' </summary>
    Public ReadOnly Property CurrentUserName As String
        Get
            If CurrentUser Is Nothing Then Return "User: -"
            If Not AuthProvider.AuthStrategy.AuthenticationEnabled Then Return "User: -"
            Return $"User: {CurrentUser.Username}"
        End Get
    End Property
    Public ReadOnly Property CurrentUserRole As String
        Get
            If CurrentUser Is Nothing Then Return "Role: -"
            If Not AuthProvider.AuthStrategy.AuthenticationEnabled Then Return "Role: -"
            Return $"Role: {CurrentUser.RoleName}"
        End Get
    End Property

    '============ Auto-Updating Button Label/Tooltip Properties ============
    Public ReadOnly Property CanCreateAccount As Boolean
        Get
            ' Example: with auth enabled, users present and no universal permissions, this is
            ' False; the same with no users gives True, so the first account can be created.
            Return IsAuthEnabled AndAlso (NoUsersExist Or HasUniversalPermissions)
        End Get
    End Property

    Public Property EnableAuthCommand As RelayCommand
    Public Property DisableAuthCommand As RelayCommand

    ''' <summary>
    ''' The first populate runs before the commands exist. Handlers are attached only after
    ''' InitializeCommands, because HandleUserChanged calls RaiseCanExecuteChanged on both commands
    ''' and needs them created.
    ''' </summary>
    Public Sub New()
        MyBase.New(False)
        PopulateUserInfoFromProvider()
        InitializeCommands()
        AddHandler AuthProvider.UserChanged, AddressOf HandleUserChanged
        AddHandler AuthProvider.PropertyChanged, AddressOf OnAuthProviderPropertyChanged
    End Sub

    ''' <summary>
    ''' Resyncs all mirrored state from the provider. It then raises the derived flags and command
    ''' states whose inputs, such as login state and permissions, do not notify them from their own
    ''' setters.
    ''' </summary>
    Public Sub HandleUserChanged()
        PopulateUserInfoFromProvider()
        ''Manually update toolbar button status
        NotifyPropertyChanged("CanCreateAccount")
        NotifyPropertyChanged("CanLogin")
        EnableAuthCommand.RaiseCanExecuteChanged()
        DisableAuthCommand.RaiseCanExecuteChanged()
    End Sub

    Private Sub OnAuthProviderPropertyChanged(sender As Object, e As PropertyChangedEventArgs)
        ' Only NoUsersExist is copied from general property changes; the rest of the provider
        ' state arrives through UserChanged.
        If e.PropertyName = "NoUsersExist" Then
            NoUsersExist = AuthProvider.NoUsersExist
        End If
    End Sub

    Private Sub InitializeCommands()
        EnableAuthCommand = New RelayCommand(AddressOf EnableAuth, AddressOf CanEnableAuth, Nothing)
        DisableAuthCommand = New RelayCommand(AddressOf DisableAuth, AddressOf CanDisableAuth, Nothing)
    End Sub

    ''' <summary>
    ''' The two can-execute checks are opposites, so exactly one of the enable and disable commands
    ''' is available for any IsAuthEnabled value.
    ''' </summary>
    Private Function CanEnableAuth() As Boolean
        Return Not IsAuthEnabled
    End Function

    Private Function CanDisableAuth() As Boolean
        Return IsAuthEnabled
    End Function

    ''' <summary>
    ''' Answering No does nothing. On Yes the Basic strategy is saved, but IsAuthEnabled is not
    ''' changed here; AuthStrategyChanged subscribers handle the restart the dialog mentions.
    ''' </summary>
    Private Sub EnableAuth()
        Dim result = MessageBox.Show("Enabling authentication will require a restart of Spikemark. Do you want to proceed?",
                                    "Confirm Enable Authentication",
                                    MessageBoxButton.YesNo,
                                    MessageBoxImage.Warning)
        If result = MessageBoxResult.Yes Then
            ActivityLog.LogInfo(Me, "Enabling authentication")
            AuthProvider.SaveAuthStrategy(AuthProvider.AuthStrategyType.Basic)
            RaiseEvent AuthStrategyChanged(Me, EventArgs.Empty)
        End If
    End Sub

    ''' <summary>
    ''' Same flow as EnableAuth, but it saves the None strategy.
    ''' </summary>
    Private Sub DisableAuth()
        Dim result = MessageBox.Show("Disabling authentication will require a restart of Spikemark. Do you want to proceed?",
                                    "Confirm Disable Authentication",
                                    MessageBoxButton.YesNo,
                                    MessageBoxImage.Warning)
        If result = MessageBoxResult.Yes Then
            ActivityLog.LogInfo(Me, "Disabling authentication")
            AuthProvider.SaveAuthStrategy(AuthProvider.AuthStrategyType.None)
            RaiseEvent AuthStrategyChanged(Me, EventArgs.Empty)
        End If
    End Sub

    ''' <summary>
    ''' Each setter below notifies only when its value differs. The exception is CurrentUser, which
    ''' is always a new object and so always notifies.
    ''' </summary>
    Private Sub PopulateUserInfoFromProvider()
        CurrentUser = New SpikemarkPrincipalVM(AuthProvider.CurrentPrincipal)
        HasUniversalPermissions = CurrentUser.HasUniversalPermissions
        IsLoggedIn = AuthProvider.IsLoggedIn
        IsAuthEnabled = AuthProvider.AuthenticationRequired
        NoUsersExist = AuthProvider.NoUsersExist
    End Sub

End Class

End Namespace
