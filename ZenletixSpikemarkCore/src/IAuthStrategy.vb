''' <summary>
''' Authentication strategy: reports whether it is enabled and its strategy type, and turns a
''' username and password into a principal.
''' </summary>
Public Interface IAuthStrategy
    ReadOnly Property AuthenticationEnabled As Boolean
    Function Authenticate(username As String, password As String) As Auth.ISpikemarkPrincipal
    ReadOnly Property StrategyType As AuthProvider.AuthStrategyType
End Interface
