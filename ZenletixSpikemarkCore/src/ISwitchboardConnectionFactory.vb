''' <summary>
''' Factory creates a SwitchboardConnection.  Mainly used to create a connection based on some sort of configuration settings.
''' </summary>
Public Interface ISwitchboardConnectionFactory

    ''' <summary>
    ''' Creates a new class implementing <see cref="SwitchboardConnection"/> 
    ''' </summary>
    Function Create() As SwitchboardConnection


End Interface
