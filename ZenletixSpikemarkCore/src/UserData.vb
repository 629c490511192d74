Imports System.Text.Json.Serialization
Imports Zenletix.SpikemarkCore.Auth.Roles

''' <summary>
''' Encapsulates information about a user.
''' </summary>
Public Structure UserData

    Public Property Name As String
    Public Property HashedPassword As String
    Public Property Salt As String
    ''' <summary>
    ''' Only RoleName is written to JSON; after loading, the resolved Role has to be looked up again
    ''' by this name.
    ''' </summary>
    Public Property RoleName As String

    <JsonIgnore>
    Private _role As SpikemarkRole

    <JsonIgnore>
    Public Property Role As SpikemarkRole
        Get
            Return _role
        End Get
        Set(value As SpikemarkRole)
            _role = value
            ' Setting Role overwrites RoleName with the role's name, so the two stay in step when
            ' saved.
            RoleName = _role.Name
        End Set
    End Property

    Public Property ForceResetPassword As Boolean

#Region "Constructors"

    ''' <summary>
    ''' JSON deserialization uses this constructor, so Role is left unset until the caller resolves
    ''' it from RoleName.
    ''' </summary>
    <JsonConstructor>
    Public Sub New(name As String, hashedPassword As String, salt As String, roleName As String,
                   forceResetPassword As Boolean)
        Me.Name = name
        Me.HashedPassword = hashedPassword
        Me.Salt = salt
        Me.RoleName = roleName
        Me.ForceResetPassword = forceResetPassword
    End Sub

    Public Sub New(name As String, hashedPassword As String, salt As String, role As SpikemarkRole,
                   Optional forceResetPwd As Boolean = False)
        Me.Name = name
        Me.HashedPassword = hashedPassword
        Me.Salt = salt
        Me.RoleName = role.Name
        Me.Role = role
        Me.ForceResetPassword = forceResetPwd
    End Sub

#End Region

    Public Overrides Function Equals(obj As Object) As Boolean
        If obj Is Nothing OrElse Not TypeOf obj Is UserData Then Return False
        Dim other As UserData = CType(obj, UserData)
        ' Role itself is not compared, so two users with the same RoleName are equal even if their
        ' resolved Role objects differ.
        Return Me.Name = other.Name AndAlso
               Me.HashedPassword = other.HashedPassword AndAlso
               Me.Salt = other.Salt AndAlso
               Me.RoleName = other.RoleName AndAlso
               Me.ForceResetPassword = other.ForceResetPassword
    End Function

    Public Overrides Function GetHashCode() As Integer
        ' Null strings hash as "", so a default instance can be hashed without throwing, and the
        ' hash uses the same fields as Equals.
        Return If(Name, "").GetHashCode() Xor If(HashedPassword, "").GetHashCode() Xor If(Salt, "").GetHashCode() Xor If(RoleName, "").GetHashCode() Xor ForceResetPassword.GetHashCode()

    End Function

    Public Overrides Function ToString() As String

        Return Name

    End Function

    ''' <summary>
    ''' Because UserData is a structure, "user = Nothing" compares against a default instance, which
    ''' is how callers detect a missing user.
    ''' </summary>
    Public Shared Operator =(user1 As UserData, user2 As UserData) As Boolean
        Return user1.Equals(user2)
    End Operator

    Public Shared Operator <>(user1 As UserData, user2 As UserData) As Boolean
        Return Not user1.Equals(user2)
    End Operator

End Structure
