' Keeps roles in a CrudManager tied to a roles file, and keeps the names of the default and admin
' roles in a second file beside it. The constructor seeds and saves five built-in roles when the
' roles file is missing, then loads both files. Most calls pass straight to the CrudManager, while
' SaveToSource and LoadFromSource handle the store first and the config second.
Imports System.Collections.Immutable
Imports System.IO
Imports System.Text.Json
Imports ZENLETIX.DataStructures

Namespace Auth.Roles
Public Class LocalRoleManager
    Implements IRoleManager

    Protected Property BackingCrudManager As CrudManager(Of SpikemarkRole)
    Public Property FilePath As String
    <Obsolete("Move away from using the config file, as it's unnecessary")>
    Protected Property ConfigFilePath As String
    Public Property DefaultRole As SpikemarkRole Implements IRoleManager.DefaultRole
    Public Property AdminRole As SpikemarkRole Implements IRoleManager.AdminRole
    Public Property Items As ObservableDictionary(Of String, SpikemarkRole) Implements IRoleManager.Items
        Get
            Return BackingCrudManager.Items
        End Get
        Set(value As ObservableDictionary(Of String, SpikemarkRole))
            BackingCrudManager.Items = value
        End Set
    End Property
    Public Sub New()
        Me.New(Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "Spikemark", "Roles.json"))
    End Sub
    Public Sub New(filePath As String)
        Me.FilePath = filePath
        ' For filePath Data\Roles.json this gives Data\RolesConfig.json, so the two files always
        ' share a directory.
        ConfigFilePath = Path.Combine(Path.GetDirectoryName(filePath), "RolesConfig.json")
        BackingCrudManager = New CrudManager(Of SpikemarkRole)(filePath)
        ' FirstTimeSetup must run after BackingCrudManager exists, since AddItem and SaveToSource
        ' go through it; LoadFromSource then replaces DefaultRole and AdminRole with the copies
        ' read back.
        If Not File.Exists(Me.FilePath) Then
            FirstTimeSetup()
        End If
        LoadFromSource()
    End Sub
    Public Function GetItemByName(identifier As String) As SpikemarkRole Implements IRoleManager.GetItemByName
        Return BackingCrudManager.GetItemByName(identifier)
    End Function
    Public Function AddItem(item As SpikemarkRole) As Boolean Implements IRoleManager.AddItem
        Return BackingCrudManager.AddItem(item)
    End Function
    Public Function RemoveItemByName(identifier As String) As Boolean Implements IRoleManager.RemoveItemByName
        Dim role = GetItemByName(identifier)
        ' Refuses a name that resolves to Nothing, a role marked not Deletable, or the current
        ' DefaultRole; these comparisons use SpikemarkRole's = operator, which compares GUIDs
        ' only.
        If role = Nothing OrElse Not role.Deletable OrElse role = DefaultRole Then
            Return False
        Else
            Return BackingCrudManager.RemoveItemByName(identifier)
        End If
    End Function
    Public Function UpdateItem(item As SpikemarkRole) As Boolean Implements IRoleManager.UpdateItem
        Return BackingCrudManager.UpdateItem(item)
    End Function
    Public Function ItemExists(identifier As String) As Boolean Implements IRoleManager.ItemExists
        Return BackingCrudManager.ItemExists(identifier)
    End Function
    Public Sub SaveToSource() Implements IRoleManager.SaveToSource
        BackingCrudManager.SaveToSource()
        FileUtilities.SerializeObjectToFile(ConfigFilePath, GenerateConfigData())
    End Sub
    ''' <summary>
    ''' The keys are the property names DefaultRole and AdminRole, which LoadConfigData looks up to
    ''' restore both roles by name.
    ''' </summary>
    Private Function GenerateConfigData() As Dictionary(Of String, String)
        Dim configData As New Dictionary(Of String, String) From {
        {NameOf(DefaultRole), DefaultRole.Name},
        {NameOf(AdminRole), AdminRole.Name}
        }
        Return configData
    End Function
    Public Sub LoadFromSource() Implements IRoleManager.LoadFromSource
        BackingCrudManager.LoadFromSource()
        LoadConfigData()
    End Sub
    Private Sub LoadConfigData()
        Dim configPath = ConfigFilePath
        ' With no config file, or with a key missing from it, the current role stays as it was.
        If File.Exists(configPath) Then
            Dim configData = FileUtilities.DeserializeObjectFromFile(Of Dictionary(Of String, String))(configPath)
            If configData.ContainsKey(NameOf(DefaultRole)) Then
                DefaultRole = GetItemByName(configData(NameOf(DefaultRole)))
            End If
            If configData.ContainsKey(NameOf(AdminRole)) Then
                AdminRole = GetItemByName(configData(NameOf(AdminRole)))
            End If
        End If
    End Sub
    ''' <summary>
    ''' Adds five defaults, makes the guest role the default and the admin role the admin, then
    ''' saves so that both files exist before the constructor loads them.
    ''' </summary>
    Private Sub FirstTimeSetup()
        AddItem(AuthUtilities.DefaultAdminRole)
        AddItem(AuthUtilities.DefaultGuestRole)
        AddItem(AuthUtilities.DefaultCommissioner)
        AddItem(AuthUtilities.DefaultProgrammerRole)
        AddItem(AuthUtilities.DefaultOperatorRole)
        DefaultRole = GetItemByName(AuthUtilities.DefaultGuestRole.Name)
        AdminRole = GetItemByName(AuthUtilities.DefaultAdminRole.Name)
        SaveToSource()
    End Sub
End Class
End Namespace
