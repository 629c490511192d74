Imports Zenletix.SpikemarkCore.Auth.Aspects
Imports Zenletix.SpikemarkCore.Auth

Namespace Auth
Public Class AuthEditModeController
    Public Property BackingObject As Object

    Sub New(ByVal backingObject As Object)
        Me.BackingObject = backingObject
    End Sub

    ''' <summary>
    ''' Throws ArgumentException when propName is not a public property of BackingObject's type.
    ''' </summary>
    Public Function GetEditModeForProperty(ByVal propName As String) As AuthUtilities.EditModeType
        Dim propInfo = BackingObject.GetType.GetProperty(propName)
        If propInfo Is Nothing Then
            Throw New ArgumentException(String.Format("Property {0} does not exist on type {1}. Please ensure you are using the NameOf(<property>).", propName, BackingObject.GetType.Name))
        End If

        ' Read from the calling thread; any principal that is not a SpikemarkPrincipal is treated
        ' as no principal.
        Dim principal = System.Threading.Thread.CurrentPrincipal

        If TypeOf principal Is SpikemarkPrincipal Then
            Return GetEditModeForProperty(propInfo, DirectCast(principal, SpikemarkPrincipal))
        Else
            Return GetEditModeForProperty(propInfo, Nothing)
        End If

    End Function


    Private Function GetEditModeForProperty(ByVal prop As System.Reflection.PropertyInfo, ByVal currentPrincipal As SpikemarkPrincipal) As AuthUtilities.EditModeType
        Dim permissionAttribute = Attribute.GetCustomAttribute(prop, GetType(AuthPermissionAttribute))
        'Auth on the backing type gets overridden by the property if it exists.
        Dim typePermissionAttribute = Attribute.GetCustomAttribute(BackingObject.GetType, GetType(AuthPermissionAttribute))

        ' Example: a property with no attribute, on a type marked with one, uses the type's
        ' attribute; with neither, nothing restricts the property and the result is ReadWrite.
        If permissionAttribute Is Nothing And typePermissionAttribute Is Nothing Then
            Return AuthUtilities.EditModeType.ReadWrite
        Else
            If permissionAttribute Is Nothing Then permissionAttribute = DirectCast(typePermissionAttribute, AuthPermissionAttribute)
            ' No principal means the non-authorized edit mode.
            If currentPrincipal Is Nothing Then
                'No current principal set, automatically use the non-auth member
                Return DirectCast(permissionAttribute, AuthPermissionAttribute).NonAuthorizedEditMode
            Else
                ' RequiredPermission is passed to HasPermission as its integer value.
                If currentPrincipal.HasPermission(CInt(DirectCast(permissionAttribute, AuthPermissionAttribute).RequiredPermission)) Then
                    Return DirectCast(permissionAttribute, AuthPermissionAttribute).AuthorizedEditMode
                Else
                    Return DirectCast(permissionAttribute, AuthPermissionAttribute).NonAuthorizedEditMode
                End If
            End If
        End If
    End Function
End Class
End Namespace
