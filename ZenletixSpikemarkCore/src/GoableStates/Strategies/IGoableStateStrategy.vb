Namespace GoableStates.Strategies
    ''' <summary>
    ''' Provides nothing more than the logic required to load, unload, or execute non-specific code
    ''' based on a decision as defined in subclasses of this type.
    ''' </summary>
    Public Interface IGoableStateStrategy

        ''' <summary>
        ''' Unique name of the state.  IE "Sequence Running"
        ''' </summary>
        ReadOnly Property [Name] As String

        ''' <summary>
        ''' Loads this state.  This should include whatever work has to be done to be able to be
        ''' out of the Unloaded state.
        ''' </summary>
        Sub Load()

        ''' <summary>
        ''' Unloads this state.  This should include any low-level work to make the state clean so that
        ''' when it is loaded again, it provides a clean slate allowing for proper logic to ensue.
        ''' </summary>
        Sub Unload()

        ''' <summary>
        ''' Executes this state.  Any high-level logic and work should be defined here to upkeep the
        ''' purpose of the entity this state resides within.
        ''' </summary>
        Sub Go()

    End Interface
End Namespace
