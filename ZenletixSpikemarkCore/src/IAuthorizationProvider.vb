''' <summary>
''' Exposes a change-notifying run-only-mode flag together with its read-only negation.
''' </summary>
Public Interface IAuthorizationProvider
    Inherits ComponentModel.INotifyPropertyChanged
    Property RunOnlyMode As Boolean
    ReadOnly Property IsNotRunOnlyMode As Boolean
End Interface
