' Wraps a UserData record for editing. The constructor copies its name, role and force-reset flag
' into bindable properties. Edits stay in those properties until SaveChanges writes them into the
' wrapped record or ResetChanges reloads them from it. ClearUser puts the object into an empty
' state with no record. Equality, hashing and the = operator compare only the three editable
' values, so a copy can be compared with an edited instance to spot unsaved changes.
Imports System.ComponentModel
Imports Zenletix.SpikemarkCore
Imports Zenletix.SpikemarkCore.Auth.Roles
Imports Zenletix.SpikemarkWPF.Commands

Namespace ViewModels.Auth
Public Class UserDataVM
    Inherits BaseViewModel

    ''' <summary>
    ''' UserData and IsEmptyUser have no setters and depend only on _userData, so ClearUser raises
    ''' their notifications itself.
    ''' </summary>
    Public ReadOnly Property UserData As UserData
        Get
            Return _userData
        End Get
    End Property
    Public ReadOnly Property IsEmptyUser As Boolean
        Get
            Return _userData = Nothing
        End Get
    End Property

    Public Property UserName As String
        Get
            Return _userName
        End Get
        Set(ByVal value As String)
            If value <> _userName Then
                _userName = value
                NotifyPropertyChanged("UserName")
            End If
        End Set
    End Property

    Public Property Role As SpikemarkRole
        Get
            Return _role
        End Get
        Set(ByVal value As SpikemarkRole)
            If Not value = _role Then
                _role = value
                NotifyPropertyChanged("Role")
            End If
        End Set
    End Property

    Public Property ForceResetPassword As Boolean
        Get
            Return _forceResetPwd
        End Get
        Set(ByVal value As Boolean)
            If value <> _forceResetPwd Then
                _forceResetPwd = value
                NotifyPropertyChanged("ForceResetPassword")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Passing Nothing gives the same empty state as the parameterless constructor.
    ''' </summary>
    Public Sub New(userData As UserData)
        MyBase.New(False)
        If userData = Nothing Then
            ClearUser()
        Else
            Me._userData = userData
            UserName = userData.Name
            Role = userData.Role
            ForceResetPassword = userData.ForceResetPassword
        End If
    End Sub

    Public Sub New()
        MyBase.New(False)
        ClearUser()
    End Sub

    ''' <summary>
    ''' Writes the edited values into the wrapped record; it does nothing when there is no record.
    ''' </summary>
    Public Sub SaveChanges()
        If Not _userData = Nothing Then
            _userData.Name = UserName
            _userData.Role = Role
            _userData.ForceResetPassword = ForceResetPassword
        End If
    End Sub

    ''' <summary>
    ''' Discards edits by reloading the three values from the wrapped record; it does nothing when
    ''' empty.
    ''' </summary>
    Public Sub ResetChanges()
        If Not _userData = Nothing Then
            UserName = _userData.Name
            Role = _userData.Role
            ForceResetPassword = _userData.ForceResetPassword
        End If
    End Sub

    Public Sub ClearUser()
        _userData = Nothing
        UserName = ""
        Role = Nothing
        ForceResetPassword = False
        NotifyPropertyChanged("UserData")
        NotifyPropertyChanged("IsEmptyUser")
    End Sub

    ''' <summary>
    ''' The clone is built from the wrapped record, not the current properties. After UserName is
    ''' edited from bob to rob without saving, the clone still shows bob.
    ''' </summary>
    Public Function Clone() As UserDataVM
        If _userData = Nothing Then
            Return New UserDataVM()
        Else
            Return New UserDataVM(_userData)
        End If
    End Function

    ''' <summary>
    ''' Compares only UserName, Role and ForceResetPassword. Two instances over different records
    ''' with equal values count as equal.
    ''' </summary>
    Public Overrides Function Equals(obj As Object) As Boolean
        If obj Is Nothing OrElse Not TypeOf obj Is UserDataVM Then Return False
        Dim other = CType(obj, UserDataVM)
        Return Me.UserName = other.UserName AndAlso
               Me.Role = other.Role AndAlso
               Me.ForceResetPassword = other.ForceResetPassword
    End Function

    ''' <summary>
    ''' Combines the same three values Equals uses, so instances that compare equal get equal
    ''' hashes.
    ''' </summary>
    Public Overrides Function GetHashCode() As Integer
        Return Me.UserName.GetHashCode() Xor
               Me.Role.GetHashCode() Xor
               Me.ForceResetPassword.GetHashCode()
    End Function

    Public Overrides Function ToString() As String
        Return $"UserDataVM: {UserName}, {Role.Name}, {ForceResetPassword}"
    End Function

    ''' <summary>
    ''' A Nothing left side equals only a Nothing right side. Otherwise Equals handles a Nothing
    ''' right side by returning False.
    ''' </summary>
    Public Shared Operator =(left As UserDataVM, right As UserDataVM) As Boolean
        If left Is Nothing Then Return right Is Nothing
        Return left.Equals(right)
    End Operator

    Public Shared Operator <>(left As UserDataVM, right As UserDataVM) As Boolean
        Return Not (left = right)
    End Operator

    Private _userData As UserData
    Private _userName As String
    Private _role As SpikemarkRole
    Private _forceResetPwd As Boolean

End Class
End Namespace
