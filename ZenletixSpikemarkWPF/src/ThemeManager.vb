' Loads, applies and stores the application's colour themes: a main theme (Light or Dark) and an
' accessibility theme, each held in a shared field and saved as text under a current-user registry
' key. LoadDefaults reads the stored values into the fields, then SetupTheme merges the matching
' XAML dictionaries into the application resources, followed by Brushes.xaml. ChangeThemes clears
' the merged dictionaries when given both names, validates and applies them, re-adds the standard
' style dictionaries and then Brushes.xaml. The accessibility file depends on the current main
' theme, so the main theme is always applied first. SetTheme only writes the registry and leaves
' the loaded resources unchanged.
Imports System.Windows
Imports Zenletix.SpikemarkCore
Imports Zenletix.SpikemarkCore.Authorization
Imports ZENLETIX.Logging
Imports ZENLETIX.DataStructures

Public Class ThemeManager
    ''' <summary>
    ''' The light theme is the default.
    ''' Every other theme that is added needs to selectively override whichever brushes they need to override.
    ''' The rest of the brushes will be supplied by the default theme. 
    ''' </summary>
    Public Shared ReadOnly _ZENLETIXDefaultTheme As Theme = Theme.Light
    ''' <summary>
    ''' Main theme currently in effect, set by LoadDefaults and by each successful
    ''' ApplySingularTheme, and read by GetRelativePath to pick the accessibility variant.
    ''' </summary>
    Private Shared _userDefaultTheme As Theme = Theme.Light
    Public Shared ReadOnly _ZENLETIXDefaultAccessibilityTheme As AccessibilityTheme = AccessibilityTheme.Default
    ''' <summary>
    ''' Accessibility theme currently in effect, updated the same way as the main theme field.
    ''' </summary>
    Private Shared _userDefaultAccessibilityTheme As AccessibilityTheme = AccessibilityTheme.Default

    Public Enum Theme
        Light = 0
        Dark = 1
    End Enum

    Public Enum AccessibilityTheme
        [Default] = 0
        Deuteranopia = 1
        Protanopia = 2
        Tritanopia = 3
    End Enum

    Public Overrides Function ToString() As String
        Return "Theme Manager"
    End Function

    Public ReadOnly Property AccessibilityThemeListOptions As List(Of String)
        Get
            Dim t As New Dictionary(Of String, String)
            t.Add("Deuteranopia", "Light theme")
        End Get
    End Property

    Public Shared ReadOnly Property UserMainTheme As Theme
        Get
            Return _userDefaultTheme
        End Get
    End Property

    Public Shared ReadOnly Property UserAccessibilityTheme As AccessibilityTheme
        Get
            Return _userDefaultAccessibilityTheme
        End Get
    End Property

#Region "Setup Theme"
    ''' <summary>
    ''' Reflects the main theme recorded in the field, not whatever is stored in the registry.
    ''' </summary>
    Public Shared ReadOnly Property IsDarkMode As Boolean
        Get
            Return _userDefaultTheme = Theme.Dark
        End Get
    End Property

    Public Sub LoadDefaults()
        ' Call this before SetupTheme, otherwise SetupTheme applies the initial Light and Default
        ' values.
        _userDefaultTheme = CType(GetStoredTheme, Theme)
        _userDefaultAccessibilityTheme = CType(GetStoredAccessibilityTheme, AccessibilityTheme)
    End Sub

    Public Sub SetupTheme()
        ' AndAlso applies the main theme first, which updates the field GetRelativePath reads, so
        ' the accessibility file gets the matching _DARK or _LIGHT suffix; if the main theme is
        ' not applied, the accessibility theme is skipped too.
        Dim isSuccess As Boolean = (ApplySingularTheme(_userDefaultTheme, "main") AndAlso _
                                    ApplySingularTheme(_userDefaultAccessibilityTheme, "accessibility"))
        If isSuccess Then
            ' Apply brushes before we have the chance to load actual resources, that's why this does not go into the methods above
            ApplyResources("Resources/Themes/Brushes.xaml")
        End If
    End Sub

    ''' <summary>
    ''' No light theme validation. We already have theme validation before restarting the application
    ''' </summary>
    Private Shared Function ApplySingularTheme(themeValue As Object, themeType As Object) As Object
        ' Adds the theme's dictionary to the merged resources and records the value in the field
        ' chosen by themeType; an empty value returns False and changes nothing.
        If Not String.IsNullOrEmpty(themeValue) Then
            ApplyResources(GetRelativePath(themeValue, themeType))
            ' Any type other than "main" is recorded as accessibility here, but GetRelativePath
            ' has already thrown for unknown types before this point.
            If themeType = "main" Then
                _userDefaultTheme = themeValue
            Else
                _userDefaultAccessibilityTheme = themeValue
            End If
            Return True
        Else
            Return False
        End If
    End Function

    Public Shared Sub ChangeThemes(mainTheme As String, accessibilityThemeName As String)
        Dim app As Application = DirectCast(Application.Current, Application)

        ' With either name empty nothing is cleared, and the new dictionaries are stacked on top
        ' of the existing ones.
        If Not String.IsNullOrEmpty(mainTheme) AndAlso Not String.IsNullOrEmpty(accessibilityThemeName) Then
            app.Resources.MergedDictionaries.Clear()
        End If

        ' A name that fails to parse is logged and replaced by the built-in default, for example
        ' "dark" (parsing is case-sensitive) or an empty string.
        If Not VerifyTheme(mainTheme, "main") Then
            ActivityLog.LogError("Theme Manager", $"There is a problem with the {mainTheme} theme. The default theme will be used instead.")
            mainTheme = CType(_ZENLETIXDefaultTheme, String)
        End If

        If Not VerifyTheme(accessibilityThemeName, "accessibility") Then
            ActivityLog.LogError("Theme Manager", $"There is a problem with the {accessibilityThemeName} theme. The default theme will be used instead.")
            accessibilityThemeName = CType(_ZENLETIXDefaultAccessibilityTheme, String)
        End If

        Dim isSuccess As Boolean = (ApplySingularTheme(ThemeFromString(mainTheme), "main") AndAlso _
                                    ApplySingularTheme(AccessibilityThemeFromString(accessibilityThemeName), "accessibility"))
        ' Clearing also removed the standard style dictionaries, so they are re-added after the
        ' theme dictionaries.
        If (isSuccess) Then
            ' Apply standard resources so that the graphics referenced in the theme work as expected
            ReApplyStandardResources()
        End If

        ' Apply brushes before we have the chance to load actual resources, that's why this does not go into the methods above
        ApplyResources("Resources/Themes/Brushes.xaml")
    End Sub

    Public Shared Function ThemeFromString(themeStr As String) As Theme
        ' Throws for text that is not a member name or number, which is why callers run
        ' VerifyTheme first.
        Return [Enum].Parse(GetType(Theme), themeStr)
    End Function

    Public Shared Function AccessibilityThemeFromString(themeStr As String) As AccessibilityTheme
        Return [Enum].Parse(GetType(AccessibilityTheme), themeStr)
    End Function

    Private Shared Function GetRegisterKey(Optional writeAccess As Boolean = False) As Object
        ' Opens the current-user subkey named by REGISTRY_PATH, read-only unless writeAccess is
        ' set; OpenSubKey returns Nothing when the key does not exist, and callers treat that as a
        ' reason to use the defaults.
        Return Microsoft.Win32.Registry.CurrentUser.OpenSubKey(REGISTRY_PATH, writeAccess)
    End Function

    Public Shared Function GetStoredTheme() As Object
        Dim regKey As Microsoft.Win32.RegistryKey = GetRegisterKey()

        If regKey Is Nothing Then
            ' The default theme
            Return _ZENLETIXDefaultTheme
        Else
            ' The built-in default is used when the key exists but has no value with this name.
            Dim stringVal As String = regKey.GetValue(DEFAULT_THEME_REGISTER_NAME, _ZENLETIXDefaultTheme)
            regKey.Close()
            ' An unparsable stored value falls back to the built-in default.
            If Not VerifyTheme(stringVal, "main") Then
                stringVal = CType(_ZENLETIXDefaultTheme, String)
            Else
                ActivityLog.LogInfo("Theme Manager", $"Loading {stringVal}")
                stringVal = CType([Enum].Parse(GetType(Theme), stringVal), Theme)
            End If
            Return stringVal
        End If
    End Function

    Public Shared Function GetStoredAccessibilityTheme() As Object
        Dim regKey As Microsoft.Win32.RegistryKey = GetRegisterKey()

        If regKey Is Nothing Then
            ' The default theme
            Return _ZENLETIXDefaultAccessibilityTheme
        Else
            Dim stringVal As String = regKey.GetValue(DEFAULT_ACCESSIBILITY_THEME_REGISTER_NAME, _ZENLETIXDefaultAccessibilityTheme)
            regKey.Close()
            ' Same fallback as for the main theme: a stored value that fails parsing becomes the
            ' built-in accessibility default.
            If Not VerifyTheme(stringVal, "accessibility") Then
                stringVal = CType(_ZENLETIXDefaultAccessibilityTheme, String)
            Else
                ActivityLog.LogInfo("Theme Manager", $"Loading {stringVal}")
                stringVal = CType([Enum].Parse(GetType(AccessibilityTheme), stringVal), AccessibilityTheme)
            End If
            Return stringVal
        End If
    End Function

    Private Shared Sub ReApplyStandardResources()
        ' These dictionaries are re-added after ChangeThemes clears the merged dictionaries, so a
        ' dictionary left out of this list stays absent after a theme change.
        Dim paths As String() = {"Resources/ZENLETIX_logo.xaml", "Resources/ComboBoxStyle.xaml", "Resources/ControlsStylesDictionary.xaml",
                                 "Resources/CueControlButtonsDictionary.xaml", "Resources/CueLinkStylesDictionary.xaml",
                                 "Resources/GraphicsDictionary.xaml", "Resources/IconsDictionary.xaml", "Resources/MenuStyle.xaml",
                                 "Resources/ShapesDictionary.xaml", "Resources/StagehandCardDictionary.xaml",
                                 "Resources/StagehandListCardsDictionary.xaml", "Resources/TagsDictionary.xaml",
                                 "Controls/CueList/StagehandMovementDictionary.xaml", "Resources/TextStyle.xaml", "Styles.xaml",
                                 "Resources/TablesGridsListsDictionary.xaml", "Resources/TooltipsAndContextMenuStyles.xaml",
                                 "Resources/ScrollbarStyles.xaml"}
        For Each resource In paths
            ApplyResources(resource)
        Next
    End Sub

    Private Shared Sub ApplyResources(src As String)
        Dim resourceDictionary As ResourceDictionary = New ResourceDictionary()
        ' Relative URIs resolve against the application's own resources. Each call adds a new
        ' dictionary and removes nothing, so for duplicate keys the dictionary added later wins;
        ' that is how Brushes.xaml, added last, takes precedence.
        resourceDictionary.Source = New Uri(src, UriKind.Relative)
        DirectCast(Application.Current, Application).Resources.MergedDictionaries.Add(resourceDictionary)
    End Sub

#End Region 'Setup Theme

#Region "Set New Theme"

    Private Shared Function GetRelativePath(themeValue As Object, themeType As Object) As Object
        Dim path As String

        ' Example: main "Dark" gives Resources/Themes/Dark.xaml, while accessibility "Protanopia"
        ' with the main theme Dark gives Resources/Themes/Accessibility/Protanopia_DARK.xaml.
        Select Case themeType
            Case "main"
                path = "Resources/Themes/"
            Case "accessibility"
                path = "Resources/Themes/Accessibility/"
                ' Accessibility themes only come with light and dark variations
                If UserMainTheme = Theme.Dark Then
                    themeValue = themeValue.ToString() + "_DARK"
                Else
                    themeValue = themeValue.ToString() + "_LIGHT"
                End If
            Case Else
                Throw New ArgumentException("Invalid theme type. Must be either 'main' or 'accessibility'")
        End Select

        Return path + themeValue.ToString() + ".xaml"
    End Function

    Private Shared Function VerifyTheme(themeStr As String, themeType As String) As Boolean
        ' Only parse success is checked and the parsed value is thrown away; null, empty or
        ' unknown names throw inside Parse and give False, but an invalid themeType throws instead
        ' of returning False.
        Select Case themeType
            Case "main"
                Try
                    Dim themeStrParsed As Integer = [Enum].Parse(GetType(Theme), themeStr)
                Catch e As Exception
                    Return False
                End Try
            Case "accessibility"
                Try
                    Dim themeStrParsed As Integer = [Enum].Parse(GetType(AccessibilityTheme), themeStr)
                Catch e As Exception
                    Return False
                End Try
            Case Else
                Throw New ArgumentException("Invalid theme type. Must be either 'main' or 'accessibility'")
        End Select
        Return True
    End Function

    Public Shared Sub SetTheme(newTheme As String, themeType As String)
        ' Opened writable; if the key does not exist nothing is written and no error is raised.
        ' The new value only takes effect once themes are read back from the registry through
        ' LoadDefaults and SetupTheme.
        Using regKey As Microsoft.Win32.RegistryKey = GetRegisterKey(True)
        If Not IsNothing(regKey) Then
            Select Case themeType
                Case "main"
                    regKey.SetValue(DEFAULT_THEME_REGISTER_NAME, newTheme)
                Case "accessibility"
                    regKey.SetValue(DEFAULT_ACCESSIBILITY_THEME_REGISTER_NAME, newTheme)
                Case Else
                    Throw New ArgumentException("Invalid theme type. Must be either 'main' or 'accessibility'")
            End Select
        End If
        End Using
    End Sub

#End Region 'Set New Theme

End Class
