' Links a reflected property to its owning SecuredClass, a second SecuredClass held as its type, a
' display name, and edit modes for authorized and unauthorized users.
Imports System.Reflection

Namespace Auth
    Public Class SecuredProperty

        Public ParentSecuredClass As SecuredClass
        Public BackingProperty As PropertyInfo
        Public SecuredPropertyType As SecuredClass
        Public AuthorizedEditMode As AuthUtilities.EditModeType
        Public NonAuthorizedEditMode As AuthUtilities.EditModeType
        Public DisplayName As String

        Public Sub RecalculateSecurityLevel(currentPrincipal As SpikemarkPrincipal)
        End Sub

    End Class

End Namespace
