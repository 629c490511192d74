' Hands out a DXEventManager3D for 3D object events, and can clear it.
Imports Ab3d.DirectX.Utilities

Public Interface IEventManagerProvider

	ReadOnly Property EventManager As DXEventManager3D

	Sub ClearEventManager()

End Interface
