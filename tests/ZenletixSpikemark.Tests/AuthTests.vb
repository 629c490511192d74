Imports System.IO
Imports Xunit
Imports Zenletix.SpikemarkCore
Imports Zenletix.SpikemarkCore.Auth.Permissions
Imports Zenletix.SpikemarkCore.Auth.Roles

Public Class AuthTests
    Implements IDisposable

    ''' <summary>
    ''' Each test object gets its own folder under the temp path, named with a fresh GUID, so the
    ''' role and user files of one test never meet those of another.
    ''' </summary>
    Private ReadOnly _dir As String = Path.Combine(Path.GetTempPath(), "spikemark-auth-" & Guid.NewGuid().ToString("N"))
    Private ReadOnly _roles As LocalRoleManager
    Private ReadOnly _users As LocalUserManager

    ''' <summary>
    ''' xUnit builds a new instance for every test, so each test starts with managers over a folder
    ''' no other test has used. The user manager is handed the role manager, so the roles it assigns
    ''' come from that same list.
    ''' </summary>
    Public Sub New()
        _roles = New LocalRoleManager(Path.Combine(_dir, "Roles.json"))
        _users = New LocalUserManager(_roles, Path.Combine(_dir, "Users.json"))
    End Sub

    ''' <summary>
    ''' Deletes the folder recursively, taking any Roles.json or Users.json the test saved in it.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        Directory.Delete(_dir, True)
    End Sub

    <Fact>
    Public Sub SavedUserLogsInWithItsPasswordOnly()
        Assert.True(_users.AddUser("ana", "s3cret!", _roles.GetItemByName("Operator")))
        ' The second AddUser with the same name returns False whatever its password and role, so a
        ' name can be held by only one user.
        Assert.False(_users.AddUser("ana", "other", _roles.DefaultRole))
        _users.SaveToSource()

        ' A fresh pair of managers reads the saved files back, so the checks below test what was
        ' persisted and not the in-memory state.
        Dim reloaded As New LocalUserManager(New LocalRoleManager(Path.Combine(_dir, "Roles.json")), _users.FilePath)
        Dim principal = reloaded.Authenticate("ana", "s3cret!")

        Assert.Equal("ana", principal.Identifier)
        Assert.Equal("Operator", principal.Role.Name)
        ' A password that differs only in the case of one letter fails, so the comparison is case
        ' sensitive. An unknown name gives Nothing rather than an exception.
        Assert.Null(reloaded.Authenticate("ana", "S3cret!"))
        Assert.Null(reloaded.Authenticate("bob", "s3cret!"))
        Assert.DoesNotContain("s3cret!", File.ReadAllText(_users.FilePath))
    End Sub

    <Fact>
    Public Sub PasswordsAreHashedWithTheUserNameAsSaltAndCanBeChanged()
        _users.AddUser("ana", "same", _roles.DefaultRole)
        _users.AddUser("bob", "same", _roles.DefaultRole)

        ' Two users with the same password get different hashes, as salting with the user name
        ' requires.
        Assert.NotEqual(_users.GetUser("ana").HashedPassword, _users.GetUser("bob").HashedPassword)
        Assert.True(_users.UpdatePassword("bob", "new"))
        Assert.NotNull(_users.Authenticate("bob", "new"))
        Assert.Null(_users.Authenticate("bob", "same"))
        Assert.False(_users.UpdatePassword("carl", "new"))
    End Sub

    <Fact>
    Public Sub RoleWithoutAPermissionIsNotAuthorized()
        ' AuthProvider.Instance is shared by every test, so its strategy is saved here and
        ' restored in Finally after a log out, whatever the asserts do.
        Dim provider = AuthProvider.Instance
        Dim before = provider.AuthStrategy
        _users.AddUser("ana", "pw", _roles.GetItemByName("Operator"))
        _users.AddUser("root", "pw", _roles.AdminRole)
        Try
            provider.SetAuthStrategy(_users)

            Assert.True(provider.Authenticate("ana", "pw"))
            ' With "ana" logged in as Operator, a permission can be checked by its name or by its
            ' SpikemarkPermissions value. Operator holds RunCue and Open but neither "Goable
            ' Editor" nor Save.
            Assert.True(provider.IsAuthorized("RunCue"))
            Assert.True(provider.IsAuthorized(SpikemarkPermissions.Open))
            Assert.False(provider.IsAuthorized("Goable Editor"))
            Assert.False(provider.IsAuthorized(SpikemarkPermissions.Save))
            Assert.False(provider.IsAdmin())
            Assert.False(provider.Authenticate("ana", "bad"))
            ' After the failed login, RunCue is denied even though the earlier Operator login
            ' allowed it, so a failed login leaves no one logged in.
            Assert.False(provider.IsAuthorized("RunCue"))
            Assert.True(provider.Authenticate("root", "pw"))
            Assert.True(provider.IsAuthorized("Goable Editor"))
        Finally
            provider.LogOut()
            provider.SetAuthStrategy(before)
        End Try
    End Sub

    <Fact>
    Public Sub RolesKeepTheirPermissionsWhenSavedAndLoaded()
        Dim custom As New SpikemarkRole("Crew", New List(Of Permission) From {SpikemarkPermissions.CueRun, SpikemarkPermissions.Save})
        Assert.True(_roles.AddItem(custom))
        _roles.SaveToSource()

        Dim reloaded As New LocalRoleManager(_roles.FilePath)

        Dim crew = reloaded.GetItemByName("crew")
        ' The role read back equals the one saved, and the lookup with "crew" finds "Crew", so
        ' names match ignoring case.
        Assert.Equal(custom, crew)
        Assert.Equal({SpikemarkPermissions.CueRun, SpikemarkPermissions.Save}, crew.Permissions)
        ' The reloaded manager still has Guest as the default role and an Admin role with
        ' universal permissions. Removing Admin is refused, while a custom role can be removed.
        Assert.Equal("Guest", reloaded.DefaultRole.Name)
        Assert.True(reloaded.AdminRole.HasUniversalPermissions)
        Assert.False(reloaded.RemoveItemByName("Admin"))
        Assert.True(reloaded.RemoveItemByName("Crew"))
    End Sub

    <Fact>
    Public Sub RolesAndUsersCanBeKeptUnderAPlainFileName()
        ' Bare file names resolve against the working directory, so each name carries a GUID and
        ' Finally deletes both files.
        Dim rolesName = "spikemark-roles-" & Guid.NewGuid().ToString("N") & ".json"
        Dim usersName = "spikemark-users-" & Guid.NewGuid().ToString("N") & ".json"
        Try
            Dim roles As New CrudManager(Of SpikemarkRole)(rolesName)
            Assert.True(roles.AddItem(New SpikemarkRole("Crew", New List(Of Permission) From {SpikemarkPermissions.Save})))
            roles.SaveToSource()
            Assert.NotNull(New CrudManager(Of SpikemarkRole)(rolesName).GetItemByName("crew"))

            Dim users As New LocalUserManager(_roles, usersName)
            Assert.True(users.AddUser("ana", "pw", _roles.DefaultRole))
            users.SaveToSource()
            Assert.NotNull(New LocalUserManager(_roles, usersName).Authenticate("ana", "pw"))
        Finally
            File.Delete(rolesName)
            File.Delete(usersName)
        End Try
    End Sub

    ''' <summary>
    ''' A subclass without members lets the test create a fresh provider with New instead of using
    ''' the shared Instance, which has already started.
    ''' </summary>
    Private Class StartingAuthProvider
        Inherits AuthProvider
    End Class

    <Fact>
    Public Sub AStoredCustomStrategyStartsWithTheDefault()
        ' The stored AuthStrategy value is read first and written back in Finally, so the registry
        ' setting is left as it was found.
        Dim persister As New Persistence.RegistryPersister("Auth")
        Dim stored = persister.LoadValue("AuthStrategy")
        Try
            persister.SaveValue("AuthStrategy", AuthProvider.AuthStrategyType.Custom.ToString())
            Dim provider As New StartingAuthProvider()
            ' A stored Custom strategy does not carry over: the new provider starts with None, and
            ' under None RunCue is allowed without any login.
            Assert.Equal(AuthProvider.AuthStrategyType.None, provider.CurrentAuthType)
            Assert.True(provider.IsAuthorized("RunCue"))
        Finally
            persister.SaveValue("AuthStrategy", stored)
        End Try
    End Sub

End Class
