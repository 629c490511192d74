' Backs an options screen for per-user settings: default show path, default cue color, server IP
' address, main and accessibility themes, backup saving, and two playback-manager flags. The
' constructor reads current values from the given PlaybackManager, the current-user registry key,
' the host's DNS entry and the theme manager, writing private fields directly so loading does not
' count as a change. SaveOptions snapshots the properties, writes them back to the registry, the
' disk settings and the playback manager, moves the server to a newly selected IP, and asks for a
' restart only if a theme changed. Several setters carry an authorization attribute naming a
' permission, and the color picker handler checks the same "Default Cue Color" permission before
' copying a picked color.
Imports System.ComponentModel
Imports System.Collections.ObjectModel
Imports System.Net
Imports System.Windows
Imports System.Windows.Input
Imports Zenletix.SpikemarkWeb
Imports Zenletix.SpikemarkWPF.Commands.FileCommands
Imports Zenletix.SpikemarkWPF.Commands.WorkspaceCommands
Imports Microsoft.Win32
Imports Zenletix.SpikemarkCore.Auth.Aspects
Imports Zenletix.SpikemarkCore
Imports Zenletix.SpikemarkCore.Persistence.V2.Models

Namespace ViewModels
    Public Class SpikemarkOptionsViewModel
        Inherits BaseViewModel

        Private Const WHITE_VALUE As Integer = 16777215
        Private ReadOnly _themeManager As New ThemeManager()
        ''' <summary>
        ''' Set only by the two theme setters, and read by SaveOptions to decide whether the restart
        ''' prompt appears.
        ''' </summary>
        Private _restartRequired As Boolean = False

        Private _colorPickerVM As ColorPickerVM
        Public Property LaunchColorPicker As ICommand
        Public Property SaveOptionsCommand As ICommand
        Public Property ResetDefaultShowCommand As ICommand

        Public ReadOnly Property IPAddresses As ObservableCollection(Of String)

        Public ReadOnly Property Themes As ObservableCollection(Of String)
        Public ReadOnly Property AccessibilityThemes As ObservableCollection(Of String)

        Private _defaultCueColor As String = OldMovement.DEFAULT_CUE_COLOR
        Public Property DefaultCueColor As String
            Get
                Return _defaultCueColor
            End Get
            <AuthorizationAspect(PermissionName:="Default Cue Color")>
            Set(value As String)
                _defaultCueColor = value
                NotifyPropertyChanged()
            End Set
        End Property

        Private _selectedAccessibilityTheme As String = ""
        Public Property SelectedAccessibilityTheme As String
            Get
                Return _selectedAccessibilityTheme
            End Get
            Set(value As String)
                ' Reselecting the current theme returns here, so it neither flags a restart nor
                ' raises a notification.
                If value = _selectedAccessibilityTheme Then Return

                _selectedAccessibilityTheme = value
                _restartRequired = True
                NotifyPropertyChanged()
            End Set
        End Property

        Private _selectedTheme As String = ""
        Public Property SelectedTheme As String
            Get
                Return _selectedTheme
            End Get
            Set(value As String)
                If value = _selectedTheme Then Return

                _selectedTheme = value
                _restartRequired = True
                NotifyPropertyChanged()
            End Set
        End Property

        Private _selectedAddr As String = ""
        Public Property SelectedAddr As String
            Get
                Return _selectedAddr
            End Get
            <AuthorizationAspect(PermissionName:="Spikemark IP Address")>
            Set(value As String)
                _selectedAddr = value
                NotifyPropertyChanged()
            End Set
        End Property

        Private _isPlaybackStackingAllowed As Boolean
        Public Property IsPlaybackStackingAllowed As Boolean
            Get
                Return _isPlaybackStackingAllowed
            End Get
            <AuthorizationAspect(PermissionName:="Playback Stacking")>
            Set(value As Boolean)
                _isPlaybackStackingAllowed = value
                NotifyPropertyChanged()
            End Set
        End Property

        Private _isResetPlaybackSpeedOnCueLoad As Boolean
        Public Property IsResetPlaybackSpeedOnCueLoad As Boolean
            Get
                Return _isResetPlaybackSpeedOnCueLoad
            End Get
            <AuthorizationAspect(PermissionName:="Reset Playback Speed")>
            Set(value As Boolean)
                _isResetPlaybackSpeedOnCueLoad = value
                NotifyPropertyChanged()
            End Set
        End Property

        Private _playbackManager As PlaybackManager
        Public Property PlaybackManager As PlaybackManager
            Get
                Return _playbackManager
            End Get
            Set(value As PlaybackManager)
                _playbackManager = value
                NotifyPropertyChanged()
            End Set
        End Property

        Private _defaultShow As String = ""
        Public Property DefaultShow As String
            Get
                Return _defaultShow
            End Get
            <AuthorizationAspect(PermissionName:="Default Show")>
            Set(value As String)
                _defaultShow = value
                NotifyPropertyChanged()
            End Set
        End Property

        Private _shouldSaveBackups As Boolean = True
        Public Property ShouldSaveBackups As Boolean
            Get
                Return _shouldSaveBackups
            End Get
            Set(value As Boolean)
                If value <> _shouldSaveBackups Then
                    _shouldSaveBackups = value
                    NotifyPropertyChanged()
                End If
            End Set
        End Property

        Public Sub New(pbManager As PlaybackManager)
            MyBase.New()
            Me.PlaybackManager = pbManager
            ' The two playback flags are copied into the fields without notification; SaveOptions
            ' pushes them back to the manager.
            _isPlaybackStackingAllowed = pbManager.IsPlaybackStackingAllowed
            _isResetPlaybackSpeedOnCueLoad = pbManager.IsResetPlaybackSpeedOnCueLoad
            ' Each collection must exist before its Build method fills it, and each Select method
            ' runs after its Build method, since SelectAddress checks membership in the filled
            ' address list.
            _IPAddresses = New ObservableCollection(Of String)
            BuildAddressList()
            SelectAddress()
            LoadPath()
            LoadDefaultCueColor()
            _Themes = New ObservableCollection(Of String)
            BuildThemesList()
            SelectStoredTheme()
            _AccessibilityThemes = New ObservableCollection(Of String)
            BuildAccessibilityThemesList()
            SelectStoredAccessibilityTheme()
            ' Created after LoadDefaultCueColor so the picker starts from the stored color rather
            ' than the field's initial default.
            _colorPickerVM = New ColorPickerVM(Me.DefaultCueColor)
            AddHandler Me._colorPickerVM.PropertyChanged, AddressOf HandleColorPickerVMPropertyChanged
            Me.LaunchColorPicker = New LaunchColorPickerCommand(_colorPickerVM)
            Me.SaveOptionsCommand = New SaveSpikemarkOptionsCommand
            Me.ResetDefaultShowCommand = New ResetDefaultShowCommand(Me)
            Me.ShouldSaveBackups = Persistence.Disk.LoadShouldSaveFromRegistry
            ' Clears the flag after loading so only changes made after construction can trigger
            ' the restart prompt.
            _restartRequired = False
        End Sub

        Public Sub SaveOptions()
            ' The values are read into locals first, and everything down to the playback-manager
            ' flags is saved before the restart prompt, so choosing Cancel there skips only
            ' applying the themes.
            Dim showPath = DefaultShow
            Dim addr = SelectedAddr
            Dim defaultCueColor = Me.DefaultCueColor
            Dim theme = SelectedTheme
            Dim accessibilityTheme = SelectedAccessibilityTheme
            Dim shouldSave = ShouldSaveBackups

            ' OpenSubKey returns Nothing when the key does not exist. In that case the key is
            ' created writable.
            Dim pathKey = Registry.CurrentUser.OpenSubKey(Zenletix.SpikemarkCore.Authorization.REGISTRY_PATH, True)

            If pathKey Is Nothing Then
                pathKey = Registry.CurrentUser.CreateSubKey(Zenletix.SpikemarkCore.Authorization.REGISTRY_PATH, True)
            End If
            pathKey.SetValue(Zenletix.SpikemarkCore.Authorization.DEFAULT_SHOW_REGISTER_NAME, showPath)
            pathKey.SetValue(Zenletix.SpikemarkCore.Authorization.DEFAULT_CUE_COLOR_REGISTER_NAME, defaultCueColor)

            Try
                ' When addr is Nothing, SetValue throws ArgumentNullException, which is swallowed
                ' so the rest of the save goes on; an empty string is still written.
                pathKey.SetValue(Zenletix.SpikemarkCore.Authorization.SPIKEMAKR_IP, addr)
            Catch ex As ArgumentNullException

            End Try

            pathKey.Close()

            ' An empty selection leaves the server on its current address.
            If Not String.IsNullOrEmpty(addr) Then
                ChangeIP(addr)
            End If

            Persistence.Disk.UpdateShouldSaveRegistry(shouldSave)

            Me.PlaybackManager.IsPlaybackStackingAllowed = Me.IsPlaybackStackingAllowed
            Me.PlaybackManager.IsResetPlaybackSpeedOnCueLoad = Me.IsResetPlaybackSpeedOnCueLoad

            'Prompt to restart
            If _restartRequired Then
                Dim result = MessageBox.Show("Saving these changes will require you to restart Spikemark do you want to continue?", "Restart Required", MessageBoxButton.OKCancel,
                    MessageBoxImage.Question, MessageBoxResult.OK)
                If result = MessageBoxResult.Cancel Then Return
                ' Themes are applied only when both the main and the accessibility names are
                ' non-empty; otherwise neither changes even though the restart was confirmed.
                If Not String.IsNullOrEmpty(theme) AndAlso Not String.IsNullOrEmpty(accessibilityTheme) Then

                    ThemeManager.SetTheme(theme, "main")
                    ThemeManager.SetTheme(accessibilityTheme, "accessibility")
                End If
            End If

        End Sub

        Private Sub LoadPath()
            Dim storedPath = GetStoredPath()

            ' Nothing means the key or the value is absent, in which case DefaultShow keeps its
            ' initial empty string.
            If storedPath IsNot Nothing Then
                _defaultShow = storedPath
                NotifyPropertyChanged(NameOf(DefaultShow))
            End If

        End Sub

        Private Sub LoadDefaultCueColor()
            Dim storedColor = GetStoredDefaultCueColor()

            If storedColor IsNot Nothing Then
                _defaultCueColor = storedColor
                NotifyPropertyChanged(NameOf(DefaultCueColor))
            End If
        End Sub

        Private Shared Function GetStoredPath() As Object

            Dim pathKey = Registry.CurrentUser.OpenSubKey(Zenletix.SpikemarkCore.Authorization.REGISTRY_PATH, False)

            If pathKey Is Nothing Then Return Nothing

            ' GetValue returns Nothing when the named value is missing.
            Dim storedPath As String = pathKey.GetValue(Zenletix.SpikemarkCore.Authorization.DEFAULT_SHOW_REGISTER_NAME)
            pathKey.Close()

            Return storedPath

        End Function

        Private Function GetStoredDefaultCueColor() As Object

            Dim pathKey = Registry.CurrentUser.OpenSubKey(Zenletix.SpikemarkCore.Authorization.REGISTRY_PATH, False)

            If pathKey Is Nothing Then Return Nothing

            ' With the default argument a missing value yields DEFAULT_CUE_COLOR, so this returns
            ' Nothing only when the whole key is missing, and the field's initializer then
            ' supplies the same default.
            Dim storedColor As String = pathKey.GetValue(Zenletix.SpikemarkCore.Authorization.DEFAULT_CUE_COLOR_REGISTER_NAME,
                                                         OldMovement.DEFAULT_CUE_COLOR)
            pathKey.Close()

            Return storedColor

        End Function

        Private Sub BuildThemesList()
            'Ugly, just want to get it out of the way
            For Each theme In [Enum].GetValues(GetType(ThemeManager.Theme))
                Themes.Add(theme.ToString())
            Next
        End Sub

        Private Sub BuildAccessibilityThemesList()
            'Ugly, just want to get it out of the way
            For Each theme In [Enum].GetValues(GetType(ThemeManager.AccessibilityTheme))
                AccessibilityThemes.Add(theme.ToString())
            Next
        End Sub

        Private Sub SelectStoredTheme()
            ' Writes the field directly, bypassing the setter, so loading the stored theme does
            ' not set _restartRequired.
            _selectedTheme = ThemeManager.UserMainTheme.ToString

            NotifyPropertyChanged(NameOf(SelectedTheme))
        End Sub

        Private Sub SelectStoredAccessibilityTheme()
            _selectedAccessibilityTheme = ThemeManager.UserAccessibilityTheme.ToString

            NotifyPropertyChanged(NameOf(SelectedAccessibilityTheme))
        End Sub


        Private Sub BuildAddressList()
            For Each addr As IPAddress In Dns.GetHostEntry(Dns.GetHostName).AddressList.ToList()
                ' IPv6 text always contains colons and dotted IPv4 text never does, so only IPv4
                ' addresses are listed.
                If Not addr.ToString.Contains(":") Then IPAddresses.Add(addr.ToString())
            Next
        End Sub

        Private Sub SelectAddress()
            ' Both statements after Then belong to the single-line If, so the address is selected
            ' and announced only when the show's stored address is one of this host's addresses;
            ' otherwise SelectedAddr stays empty.
            If IPAddresses.Contains(Show.Instance.SpikemarkIPAddr) Then _
                _selectedAddr = Show.Instance.SpikemarkIPAddr : NotifyPropertyChanged(NameOf(SelectedAddr))
        End Sub

        ''' <summary>
        ''' Changes the IP of the spikemark server and restarts the webserver if necessary
        ''' </summary>
        ''' <param name="newIP">The new ip address</param>
        Private Sub ChangeIP(newIP As String)

            Dim serverRunning = False

            ' Showstopper is told first; the web server, if its pendant is enabled, is stopped
            ' before the show's address changes and restarted afterwards with the show reassigned,
            ' so it starts only once the new address is in place.
            Show.Instance.Showstopper.ChangeIPAddress(newIP)
            If WebServer.Instance.Pendant.Enabled Then
                WebServer.Instance.StopServer()
                serverRunning = True
            End If
            Show.Instance.SpikemarkIPAddr = newIP
            If serverRunning Then
                WebServer.Instance.WebShow = Show.Instance
                WebServer.Instance.StartServer()
            End If
        End Sub

        Private Sub resetShowBrowse_Click(sender As Object, e As RoutedEventArgs)
            ' Goes through the property so bound views see the cleared path.
            Me.DefaultShow = ""
        End Sub

        Private Sub HandleColorPickerVMPropertyChanged(sender As Object, e As PropertyChangedEventArgs)
            ' Acts only when the picker's ShouldUpdate changed and the "Default Cue Color"
            ' permission is granted; otherwise a picked color is not copied.
            If AuthProvider.Instance.IsAuthorized("Default Cue Color") AndAlso e.PropertyName = NameOf(ColorPickerVM.ShouldUpdate) Then
                If _colorPickerVM.ShouldUpdate Then
                    Me.DefaultCueColor = _colorPickerVM.ColorString
                    ' Resetting the flag means a later pick must raise ShouldUpdate again, and
                    ' since copying requires ShouldUpdate to be True, any notification from this
                    ' reset copies nothing.
                    _colorPickerVM.ShouldUpdate = False
                End If
            End If
        End Sub

    End Class
End Namespace
