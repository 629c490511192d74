''' <summary>
''' A default implementation for BaseComponent that implements IPersistable
''' </summary>
Public Class PersistableComponent
	Inherits BaseComponent
	Implements IPersistable


	''' <summary>
	''' Should be raised when the component becomes dirty
	''' </summary>
	Public Event IsDirtyChanged As IPersistable.IsDirtyChangedEventHandler Implements IPersistable.IsDirtyChanged
	Protected _isDirty As Boolean = False

	Public Overridable Property IsDirty() As Boolean Implements IPersistable.IsDirty
		Get
			Return Me._isDirty
		End Get
		Set(value As Boolean)
			' The notification and IsDirtyChanged fire only on a real change, and they also
			' fire when the flag is cleared. Setting True twice raises them once.
			If Me._isDirty <> value Then
				Me._isDirty = value
				Me.NotifyPropertyChanged("IsDirty")
				RaiseEvent IsDirtyChanged(Me)
			End If
		End Set
	End Property

	''' <summary>
	''' Forwards to the base class while keeping CallerMemberName, so parameterless calls report
	''' the calling property's name.
	''' </summary>
	Protected Overrides Sub NotifyPropertyChanged(<System.Runtime.CompilerServices.CallerMemberName> Optional propertyName As String = "")
		MyBase.NotifyPropertyChanged(propertyName)
	End Sub
End Class
