Imports System.Linq.Expressions
Imports System.Security.Principal
Imports ZENLETIX.Logging
Imports Zenletix.SpikemarkCore.Auth
Imports Zenletix.SpikemarkCore.Auth.Permissions
Imports Zenletix.SpikemarkCore.Auth.Roles
Imports Zenletix.SpikemarkCore.Persistence

''' <summary>
''' Provides overall authentication and authorization management.
''' </summary>
Public Class AuthProvider
    Inherits BaseComponent

    Public Enum AuthStrategyType As Integer
        Basic
        Custom
        None
    End Enum

    Private Shared _instance As AuthProvider

    Private _guestPrincipal As ISpikemarkPrincipal = New SpikemarkPrincipal(New GenericIdentity("Guest"), AuthUtilities.DefaultGuestRole)

    Private _currentPrincipal As ISpikemarkPrincipal

    Private ReadOnly _syncLock As New Object

    Private _userManager As IUserManager
    Private _localUserManager As LocalUserManager
    Public Property RoleManager As IRoleManager

    Private _authStrategy As IAuthStrategy

    Private _overrideUniversalPermission As Boolean

    Private _registryPersister As IRegistryPersister = New RegistryPersister("Auth")

    Private Const _registryAuthStrategyKey As String = "AuthStrategy"

    Private Const DEFAULT_AUTH_STRATEGY As AuthStrategyType = AuthStrategyType.None

#Region "Properties"

    Public Event UserChanged As EventHandler
    Public Event UsersListChanged As EventHandler


    Public Property GuestPrincipal As ISpikemarkPrincipal
        Get
            Return _guestPrincipal
        End Get
        Set(ByVal value As ISpikemarkPrincipal)
            If value Is _guestPrincipal Then Return
            _guestPrincipal = value
            NotifyPropertyChanged()
        End Set
    End Property

    Public Property CurrentPrincipal As ISpikemarkPrincipal
        Get
            SyncLock _syncLock
                Return _currentPrincipal
            End SyncLock
        End Get
        Protected Set(ByVal value As ISpikemarkPrincipal)
            SyncLock _syncLock
                If value Is _currentPrincipal Then Return

                _currentPrincipal = value
                NotifyPropertyChanged()
                TriggerUserChanged()
            End SyncLock
        End Set
    End Property

    Public ReadOnly Property UserManager As IUserManager
        Get
            Return _userManager
        End Get
    End Property

    Public ReadOnly Property CurrentAuthType As AuthStrategyType
        Get
            Return _authStrategy.StrategyType
        End Get
    End Property

    ''' <summary>
    ''' Gets the singleton instance of the auth provider.
    ''' </summary>
    Public Shared ReadOnly Property Instance() As AuthProvider
        Get
            If _instance Is Nothing Then _instance = New AuthProvider()

            Return _instance
        End Get
    End Property

    Public ReadOnly Property AuthenticationRequired As Boolean
        Get
            Return _authStrategy.AuthenticationEnabled
        End Get
    End Property

    Public ReadOnly Property IsLoggedIn As Boolean
        Get
            Return CurrentPrincipal IsNot GuestPrincipal And CurrentPrincipal IsNot Nothing
        End Get
    End Property

    Public Property AuthStrategy As IAuthStrategy
        Protected Set(value As IAuthStrategy)
            If value Is _authStrategy Then Return
            _authStrategy = value
            _registryPersister.SaveValue(_registryAuthStrategyKey, CInt(_authStrategy.StrategyType))
            NotifyPropertyChanged(_registryAuthStrategyKey)
        End Set
        Get
            Return _authStrategy
        End Get
    End Property

    Public ReadOnly Property NoUsersExist As Boolean
        Get
            Return UserManager.Users.Count = 0
        End Get
    End Property

    ''' <summary>
    ''' Overrides most permissions, so everyone can view and edit logs, things can be toggled in the UI, etc.
    ''' </summary>
    Public Property OverrideUniversalPermission As Boolean
        Set(value As Boolean)
            If value = _overrideUniversalPermission Then Return
            _overrideUniversalPermission = value
            NotifyPropertyChanged()
        End Set
        Get
            Return _overrideUniversalPermission
        End Get
    End Property

#End Region

    ''' <summary>
    ''' Creates a new instance of the AuthProvider class.
    ''' </summary>
    Protected Sub New()
        OverrideUniversalPermission = False
        RoleManager = New LocalRoleManager
        _localUserManager = New LocalUserManager(RoleManager)
        _userManager = _localUserManager
        Initialize()

        AddHandler UserManager.Users.CollectionChanged, Sub()
                                                            OnUserListChanged()
                                                        End Sub

    End Sub

#Region "User Login"

    ''' <summary>
    ''' Initializes all settings managed by the auth provider.
    ''' </summary>
    Public Sub Initialize()
        'get the stored auth strategy or the default
        Dim authStrategyType As AuthStrategyType = DEFAULT_AUTH_STRATEGY
        Dim storedStrategyString As String = _registryPersister.LoadValue(_registryAuthStrategyKey)

        If Not String.IsNullOrEmpty(storedStrategyString) Then
            authStrategyType = CType([Enum].Parse(GetType(AuthStrategyType), storedStrategyString), AuthStrategyType)
        End If

        If Not SetAuthStrategy(authStrategyType) Then
            'a custom strategy must be supplied by the app; use the default until then
            _authStrategy = New NoAuthStrategy
        End If

        CurrentPrincipal = GuestPrincipal
    End Sub

    Public Sub TriggerUserChanged()
        RaiseEvent UserChanged(Me, EventArgs.Empty)
    End Sub

#End Region

#Region "User Management"

    Private Sub OnUserListChanged()
        NotifyPropertyChanged(NameOf(NoUsersExist))
        RaiseEvent UsersListChanged(Me, EventArgs.Empty)
    End Sub

    ''' <summary>
    ''' Creates an account with user-specified data.
    ''' </summary>
    Public Function CreateAccount(userData As UserData) As Boolean
        Return UserManager.AddUser(userData)
    End Function

    ''' <summary>
    ''' Creates a user account. If there are no accounts, the account will be made an admin.
    ''' </summary>
    Public Function CreateAccount(username As String, unhashedPassword As String, Optional forceSetPassword As Boolean = False) As Boolean
        Dim role As SpikemarkRole
        If NoUsersExist Then
            'if its the 1st user, create as admin
            role = _RoleManager.AdminRole
        Else
            role = _RoleManager.DefaultRole
        End If
        Return UserManager.AddUser(username, unhashedPassword, role, forceSetPassword)
    End Function

    Public Function CreateAccount(username As String, unhashedPassword As String, role As SpikemarkRole, Optional forceSetPassword As Boolean = False) As Boolean

        If NoUsersExist Then
            'if its the 1st user, create as admin
            role = _RoleManager.AdminRole
        End If

        If role = Nothing Then
            Return CreateAccount(username, unhashedPassword, forceSetPassword)

        Else
            Return _userManager.AddUser(username, unhashedPassword, role, forceSetPassword)
        End If
    End Function

    Public Function CreateAccount(username As String, unhashedPassword As String, roleName As String, Optional forceSetPassword As Boolean = False) As Boolean
        Return CreateAccount(username, unhashedPassword, _RoleManager.GetItemByName(roleName), forceSetPassword)
    End Function

    ''' <summary>
    ''' Deletes an account.
    ''' </summary>
    Public Sub DeleteAccount(username As String)
        UserManager.RemoveUser(username)
    End Sub

    ''' <summary>
    ''' Updates a user's password.
    ''' </summary>
    Public Sub UpdatePassword(username As String, newPassword As String)
        UserManager.UpdatePassword(username, newPassword)
    End Sub

    ''' <summary>
    ''' Gets the information about a user.
    ''' </summary>
    Public Function GetUser(username As String) As UserData
        Return UserManager.GetUser(username)
    End Function

    ''' <summary>
    ''' Sets the authentication strategy type to be used.
    ''' </summary>
    Public Function SetAuthStrategy(authStrategyType As AuthStrategyType) As Boolean
        Select Case authStrategyType
            Case AuthStrategyType.Basic
                AuthStrategy = _localUserManager
            Case AuthStrategyType.None
                AuthStrategy = New NoAuthStrategy
            Case Else
                Return False
        End Select

        Return True
    End Function

    ''' <summary>
    ''' Sets the authentication strategy to be used.
    ''' </summary>
    Public Function SetAuthStrategy(strategy As IAuthStrategy) As Boolean
        AuthStrategy = strategy

        Return True
    End Function

    ''' <summary>
    ''' Persists the current auth strategy type so it will be automatically used upon next app launch.
    ''' </summary>
    Public Function SaveAuthStrategy(authStrategyType As AuthStrategyType) As Boolean
        _registryPersister.SaveValue(_registryAuthStrategyKey, authStrategyType.ToString)

        Return True
    End Function

    ''' <summary>
    ''' Tries to log in as a user with the given credentials
    ''' </summary>
    ''' <returns>True if successful, False otherwise</returns>
    Public Function Authenticate(username As String, password As String) As Boolean

        Dim principal As ISpikemarkPrincipal = _authStrategy.Authenticate(username, password)

        If principal Is Nothing Then
            CurrentPrincipal = GuestPrincipal
            Return False
        Else
            CurrentPrincipal = principal
            NotifyPropertyChanged(NameOf(IsLoggedIn))
            Return True
        End If

    End Function

    ''' <summary>
    ''' Logs the user out of the system.
    ''' </summary>
    Public Sub LogOut()
        CurrentPrincipal = GuestPrincipal
        NotifyPropertyChanged(NameOf(IsLoggedIn))
    End Sub

    ''' <summary>
    ''' Checks if the user has permission to perform a particular action.
    ''' </summary>
    Public Function IsAuthorized(permissionName As String) As Boolean
        If Not AuthenticationRequired Then
            Return True
        ElseIf CurrentPrincipal Is Nothing Then
            Return False
        End If

        Return OverrideUniversalPermission OrElse CurrentPrincipal.HasPermission(permissionName)
    End Function

    Public Function IsAuthorized(permission As Permission) As Boolean
        If Not AuthenticationRequired Then
            Return True
        ElseIf CurrentPrincipal Is Nothing Then
            Return False
        End If

        Return OverrideUniversalPermission OrElse CurrentPrincipal.HasPermission(permission)
    End Function

    Public Function IsAdmin() As Boolean
        If Not AuthenticationRequired Then
            Return True
        ElseIf CurrentPrincipal Is Nothing Then
            Return False
        End If

        Return OverrideUniversalPermission OrElse (CurrentPrincipal.Role <> Nothing AndAlso CurrentPrincipal.Role.HasUniversalPermissions)

    End Function

    Public Function GetUsersByRole(role As SpikemarkRole) As List(Of UserData)
        Return UserManager.GetUsersByRole(role)
    End Function

    Public Function GetUsersByRole(roleName As String) As List(Of UserData)
        Return UserManager.GetUsersByRole(roleName)
    End Function

    Public Sub Save()
        UserManager.SaveToSource()
        RoleManager.SaveToSource()
    End Sub

    Public Sub Load()
        UserManager.LoadFromSource()
        RoleManager.LoadFromSource()
    End Sub

#End Region

End Class
