''' <summary>
''' Any part that can be told to update itself implements this.
''' </summary>
Public Interface IComponent

	Sub Update()

End Interface
