''' <summary>
''' Holds the names under which the program keeps its preferences in the registry, and the
''' login steps of the log-in form, which go through AuthProvider.
''' </summary>
Public Class Authorization

    ''' <summary>
    ''' Key under HKEY_CURRENT_USER that holds the preferences below; the same key RegistryPersister
    ''' opens for an empty location.
    ''' </summary>
    Public Const REGISTRY_PATH As String = "Software\Spikemark"

    ''' <summary>
    ''' Prefix of the custom colour values; the index of the colour follows it (CustomColor0, ...).
    ''' </summary>
    Public Const COLOR_PREFIX As String = "CustomColor"
    Public Const DEFAULT_CUE_COLOR_REGISTER_NAME As String = "DefaultCueColor"
    Public Const DEFAULT_SHOW_REGISTER_NAME As String = "DefaultShow"
    Public Const DEFAULT_THEME_REGISTER_NAME As String = "DefaultTheme"
    Public Const DEFAULT_ACCESSIBILITY_THEME_REGISTER_NAME As String = "DefaultAccessibilityTheme"
    Public Const MOVE_EDITOR_TOP As String = "MoveEditorTop"
    Public Const MOVE_EDITOR_LEFT As String = "MoveEditorLeft"
    Public Const MOVE_EDITOR_WIDTH As String = "MoveEditorWidth"
    Public Const MOVE_EDITOR_HEIGHT As String = "MoveEditorHeight"
    Public Const SHOULD_SAVE_MULTILPLE_BACKUPS As String = "ShouldSaveMultipleBackups"
    Public Const SHOULD_DISPLAY_TIME_UNITS As String = "ShouldDisplayTimeUnits"
    Public Const SPIKEMAKR_IP As String = "SpikemarkIP"

    Private Shared _instance As Authorization

    ''' <summary>
    ''' The shared instance the log-in form binds to.
    ''' </summary>
    Public Shared ReadOnly Property Instance As Authorization
        Get
            If _instance Is Nothing Then _instance = New Authorization()
            Return _instance
        End Get
    End Property

    Private _changeRequested As Boolean
    Private _userName As String
    Private _password As String

    ''' <summary>
    ''' Logs the user in through AuthProvider. While authentication is off, the credentials are
    ''' checked against the user list and kept for EnableAuthorization. Returns Nothing on success,
    ''' otherwise the message to show.
    ''' </summary>
    Public Function LogIn(username As String, password As String) As String
        Dim provider = AuthProvider.Instance
        If provider.AuthenticationRequired Then
            If provider.Authenticate(username, password) Then Return Nothing
        Else
            Dim userList = TryCast(provider.UserManager, IAuthStrategy)
            If userList IsNot Nothing AndAlso userList.Authenticate(username, password) IsNot Nothing Then
                _userName = username
                _password = password
                Return Nothing
            End If
        End If
        Return "The user name or password is incorrect."
    End Function

    ''' <summary>
    ''' Turns authentication on when it is off and logs the user in with it. Only an administrator
    ''' may; returns True when it was turned on.
    ''' </summary>
    Public Function EnableAuthorization() As Boolean
        Dim provider = AuthProvider.Instance
        If provider.AuthenticationRequired OrElse _userName Is Nothing Then Return False
        _changeRequested = True
        If Not provider.GetUser(_userName).Role.HasUniversalPermissions Then Return False
        provider.SetAuthStrategy(AuthProvider.AuthStrategyType.Basic)
        provider.Authenticate(_userName, _password)
        _userName = Nothing
        _password = Nothing
        _changeRequested = False
        Return True
    End Function

    ''' <summary>
    ''' Turns authentication off when disable is True and it is on. Only an administrator may;
    ''' returns True when it was turned off.
    ''' </summary>
    Public Function DisableAuthorization(disable As Boolean) As Boolean
        If Not disable OrElse Not AuthProvider.Instance.AuthenticationRequired Then Return False
        _changeRequested = True
        If Not AuthProvider.Instance.IsAdmin() Then Return False
        AuthProvider.Instance.SetAuthStrategy(AuthProvider.AuthStrategyType.None)
        _changeRequested = False
        Return True
    End Function

    ''' <summary>
    ''' True when the last Enable/DisableAuthorization call asked for a change that the logged-in
    ''' user may not make.
    ''' </summary>
    Public Function NotAllowedToEnableDisableAuthorization() As Boolean
        Dim result = _changeRequested
        _changeRequested = False
        Return result
    End Function

    ''' <summary>
    ''' After a login that changed no setting: an administrator leaves run-only mode.
    ''' </summary>
    Public Sub SetAdmin()
        If AuthProvider.Instance.IsAdmin() Then
            Show.Instance.RunOnlyMode = False
        End If
    End Sub

End Class
