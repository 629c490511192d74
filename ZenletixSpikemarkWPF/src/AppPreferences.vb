' Keeps per-user settings under one registry key below HKEY_CURRENT_USER: the simulation flag
' taken from the show's cue selection manager, and a user name and password pair. Each method
' opens the key for writing, creates it when it is absent, reads or writes its values, then closes
' it, so no key handle is held between calls. The password is encrypted with the Windows data
' protection API for the current user when written and decrypted when read. All callers share the
' single instance exposed by Instance.
Imports Zenletix.SpikemarkCore
Imports Microsoft.Win32
Imports System.Security.Cryptography
Imports System.Text

Public Class AppPreferences
    ''' <summary>
    ''' Created on the first read of Instance; the private constructor leaves that property as the
    ''' only way to get an instance.
    ''' </summary>
    Private Shared _instance As AppPreferences

    Public Shared ReadOnly Property Instance() As AppPreferences
        Get
            If _instance Is Nothing Then _instance = New AppPreferences
            Return _instance
        End Get
    End Property

    Private Sub New()
    End Sub

    Public Sub SaveIsSimulating()

        Dim key As RegistryKey
        key = Registry.CurrentUser.OpenSubKey(RegistryPath, True)
        If key Is Nothing Then key = Registry.CurrentUser.CreateSubKey(RegistryPath)
        ' Reads the live flag from Show.Instance at the moment of saving, so that object must
        ' already exist.
        key.SetValue("IsSimulating", Show.Instance.CueSelectionManager.IsSimulating)
        key.Close()
    End Sub

    Public Function GetIsSimulating() As Boolean

        Dim key As RegistryKey = Registry.CurrentUser.OpenSubKey(RegistryPath, True)
        If key Is Nothing Then key = Registry.CurrentUser.CreateSubKey(RegistryPath)

        ' The default False is returned when the value was never saved; the Object result is
        ' converted to Boolean on return.
        Dim stored As Object = key.GetValue("IsSimulating", False)
        key.Close()
        Return stored
    End Function

    Public ReadOnly Property RegistryPath() As String
        Get
            ' String.Format with no arguments returns the fixed path unchanged.
            Return String.Format("Software\CyriRex\SpikeMark")
        End Get
    End Property

    Public Function GetSerialFromRegistry() As SerialNumber
        Dim retVal As New SerialNumber
        Dim key As RegistryKey = Registry.CurrentUser.OpenSubKey(RegistryPath, True)
        If key Is Nothing Then key = Registry.CurrentUser.CreateSubKey(RegistryPath)

        ' A missing value falls back to the default "user".
        retVal.UserName = key.GetValue("UserName", "user")
        retVal.Password = ReadPassword(key)
        key.Close()
        Return retVal
    End Function

    ''' <summary>
    ''' A byte array is treated as protected data and decrypted for the current Windows user. Any
    ''' other stored value, including the default when none exists, is returned as a string. A
    ''' CryptographicException, such as data protected under another account, yields the default
    ''' instead of propagating.
    ''' </summary>
    Private Shared Function ReadPassword(ByVal key As RegistryKey) As String
        Dim stored As Object = key.GetValue("Password", "password")
        Dim protectedBytes As Byte() = TryCast(stored, Byte())
        If protectedBytes Is Nothing Then Return CStr(stored)
        Try
            Return Encoding.UTF8.GetString(ProtectedData.Unprotect(protectedBytes, Nothing, DataProtectionScope.CurrentUser))
        Catch ex As CryptographicException
            Return "password"
        End Try
    End Function

    Public Sub SaveSerialToRegistry(ByVal serial As SerialNumber)
        Dim key As RegistryKey = Registry.CurrentUser.OpenSubKey(RegistryPath, True)
        If key Is Nothing Then key = Registry.CurrentUser.CreateSubKey(RegistryPath)

        key.SetValue("UserName", serial.UserName)
        ' Stored as binary, which is what lets ReadPassword tell protected data apart from a plain
        ' string value.
        key.SetValue("Password", ProtectedData.Protect(Encoding.UTF8.GetBytes(serial.Password), Nothing, DataProtectionScope.CurrentUser), RegistryValueKind.Binary)
        key.Close()
    End Sub
End Class
