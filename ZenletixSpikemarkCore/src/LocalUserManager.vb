Imports System.IO
Imports System.Text.Json
Imports Zenletix.SpikemarkCore.Auth
Imports Zenletix.SpikemarkCore.Auth.Roles
Imports ZENLETIX.DataStructures
Imports ZENLETIX.Logging

''' <summary>
''' Manages user data.
''' </summary>
Public Class LocalUserManager
    Implements IUserManager, IAuthStrategy

    Public Sub New(roleManager As ICrudManager(Of SpikemarkRole))
        FilePath = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "Spikemark", "Users.json")

        Dim directoryPath As String = Path.GetDirectoryName(FilePath)

        If Not Directory.Exists(directoryPath) Then
            Directory.CreateDirectory(directoryPath)
        End If
        Users = New ObservableDictionary(Of String, UserData)
        Me.RoleManager = roleManager
        LoadFromSource()
    End Sub

    Public Sub New(roleManager As ICrudManager(Of SpikemarkRole), filePath As String)
        Me.FilePath = filePath

        Dim directoryPath As String = Path.GetDirectoryName(filePath)

        If Not String.IsNullOrEmpty(directoryPath) AndAlso Not Directory.Exists(directoryPath) Then
            Directory.CreateDirectory(directoryPath)
        End If
        Users = New ObservableDictionary(Of String, UserData)
        Me.RoleManager = roleManager
        LoadFromSource()
    End Sub

    Public ReadOnly Property AuthenticationEnabled As Boolean Implements IAuthStrategy.AuthenticationEnabled
        Get
            Return True
        End Get
    End Property

    Public Property FilePath As String

    Public Property Users As ObservableDictionary(Of String, UserData) Implements IUserManager.Users

    Public Property RoleManager As ICrudManager(Of SpikemarkRole)

    Public ReadOnly Property StrategyType As AuthProvider.AuthStrategyType Implements IAuthStrategy.StrategyType
        Get
            Return AuthProvider.AuthStrategyType.Basic
        End Get
    End Property

    ''' <summary>
    ''' Saves user data to a file on the local file system.
    ''' </summary>
    Public Sub SaveToSource() Implements IUserManager.SaveToSource
        FileUtilities.SerializeObjectToFile(FilePath, Users.Values.ToList())

    End Sub

    ''' <summary>
    ''' Reads in user data from the default user data file on the local file system.
    ''' </summary>
    Public Sub LoadFromSource() Implements IUserManager.LoadFromSource
        If Not File.Exists(FilePath) Then Return

        Dim json As String = File.ReadAllText(FilePath)

        If String.IsNullOrWhiteSpace(json) Then
            Return
        End If

        Dim storedUsers As List(Of UserData) =
        JsonSerializer.Deserialize(Of List(Of UserData))(json)

        Users.Clear()
        For Each ud As UserData In storedUsers
            ud.Role = RoleManager.GetItemByName(ud.RoleName)
            Users.Add(ud.Name, ud)
        Next
    End Sub

    ''' <summary>
    ''' Gets the info for a user based on the username.
    ''' </summary>
    Public Function GetUser(username As String) As UserData Implements IUserManager.GetUser
        If Users.ContainsKey(username) Then
            Return Users(username)
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Adds a user to the system.
    ''' </summary>
    Public Overloads Function AddUser(user As UserData) As Boolean Implements IUserManager.AddUser
        If String.IsNullOrEmpty(user.Name) OrElse UserExists(user.Name) Then Return False

        Users.Add(user.Name, user)

        Return True
    End Function

    ''' <summary>
    ''' Adds a user to the system with the given role.
    ''' </summary>
    Public Overloads Function AddUser(username As String, rawPassword As String, role As SpikemarkRole, Optional forceSetPassword As Boolean = False) As Boolean Implements IUserManager.AddUser
        Dim encryptedPassword As String = Encryption.Encrypt(rawPassword, username)
        Return AddUser(New UserData(username, encryptedPassword, username, role, forceSetPassword))
    End Function

    ''' <summary>
    ''' Removes a user from the system.
    ''' </summary>
    Public Function RemoveUser(username As String) As Boolean Implements IUserManager.RemoveUser
        Return Users.Remove(username)
    End Function

    ''' <summary>
    ''' Updates a system user record.
    ''' </summary>
    Public Function UpdateUser(user As UserData) As Boolean Implements IUserManager.UpdateUser
        RemoveUser(user.Name)
        AddUser(user)

        Return True
    End Function

    ''' <summary>
    ''' Check if username has already been created
    ''' </summary>
    Public Function UserExists(username As String) As Boolean Implements IUserManager.UserExists
        Return Users.ContainsKey(username)
    End Function

    ''' <summary>
    ''' Checks if a raw password is correct for the given user.
    ''' </summary>
    Public Function Authenticate(username As String, password As String) As ISpikemarkPrincipal Implements IAuthStrategy.Authenticate
        Dim user As UserData? = GetUser(username)

        If user Is Nothing OrElse Not UserExists(username) Then
            ActivityLog.LogWarn("Authorization ", $"Failed to log in {username}")
            Return Nothing
        End If

        If Encryption.Encrypt(password, user.Value.Salt) = user.Value.HashedPassword Then
            ActivityLog.LogInfo("Authorization ", $"Logged in {username}")
            Return New SpikemarkPrincipal(user.Value)
        Else
            ActivityLog.LogWarn("Authorization ", $"Failed to log in {username}")
            Return Nothing
        End If

    End Function

    ''' <summary>
    ''' Updates the password for a user.
    ''' </summary>
    Public Function UpdatePassword(username As String, newPassword As String) As Boolean Implements IUserManager.UpdatePassword
        Dim user As UserData = GetUser(username)

        If user = Nothing Then
            Return False
        End If

        user.HashedPassword = Encryption.Encrypt(newPassword, user.Salt)
        user.ForceResetPassword = False
        Return UpdateUser(user)
    End Function

    ''' <summary>
    ''' Gets all users in the system with the given role.
    ''' </summary>
    Public Function GetUsersByRole(role As SpikemarkRole) As List(Of UserData) Implements IUserManager.GetUsersByRole
        Return GetUsersByRole(role.Name)
    End Function

    ''' <summary>
    ''' Gets all users in the system with the given role.
    ''' </summary>
    Public Function GetUsersByRole(roleName As String) As List(Of UserData) Implements IUserManager.GetUsersByRole

        Return (From user As UserData In Users.Values Where user.RoleName = roleName).ToList()

    End Function

End Class
