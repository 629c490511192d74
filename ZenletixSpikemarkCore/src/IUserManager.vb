' Manages user accounts. It keeps users in an observable dictionary and offers add, remove, update
' and password operations that report success as a Boolean. Users can be looked up by role object
' or by role name, and the whole set is saved to and loaded from a backing source on request.
Imports Zenletix.SpikemarkCore.Auth.Roles

Public Interface IUserManager

    Property [Users] As DataStructures.ObservableDictionary(Of String, UserData)

#Region "User Manipulation"

    Function GetUser(ByVal username As String) As UserData

    Function AddUser(ByVal user As UserData) As Boolean

    ''' <summary>
    ''' When forceSetPassword is omitted it defaults to False.
    ''' </summary>
    Function AddUser(ByVal username As String, ByVal password As String, ByVal [role] As SpikemarkRole, Optional ByVal forceSetPassword As Boolean = False) As Boolean

    Function RemoveUser(ByVal username As String) As Boolean

    Function UpdateUser(ByVal user As UserData) As Boolean

    Function UserExists(ByVal username As String) As Boolean

    Function UpdatePassword(ByVal username As String, ByVal newPassword As String) As Boolean

#End Region

#Region "User Retrieval"

    Function GetUsersByRole(ByVal [role] As SpikemarkRole) As List(Of UserData)

    Function GetUsersByRole(ByVal roleName As String) As List(Of UserData)

#End Region

#Region "Persistence"

    Sub SaveToSource()

    Sub LoadFromSource()

#End Region

End Interface
