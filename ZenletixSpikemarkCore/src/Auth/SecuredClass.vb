' Pairs a reflected type with its secured properties and the edit modes for authorized and
' unauthorized users.
Namespace Auth
    Public Class SecuredClass
        Public BackingType As Type
        Public Properties As List(Of SecuredProperty)
        Public AuthorizedEditMode As AuthUtilities.EditModeType
        Public NonAuthorizedEditMode As AuthUtilities.EditModeType
        Public IsTaggedAsSecured As Boolean

    End Class

End Namespace
