' States a movement can be in, including partially loaded, faulted and inactive.
Namespace Persistence.V2.Models
	Public Enum MovementStateEnum
		unloaded
		partiallyLoaded
		loaded
		running
		complete
		faulted
        inactive
    End Enum
End Namespace
