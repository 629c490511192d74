Imports Zenletix.SpikemarkCore

Namespace ViewModels
    ''' <summary>
    ''' A view model that keeps a dirty flag, so the owner of the settings knows when it must be
    ''' saved again.
    ''' </summary>
    Public Class PersistableViewModel
        Inherits BaseViewModel
        Implements IPersistable

        ''' <summary>
        ''' Raised when IsDirty changes, both when it is set and when it is cleared.
        ''' </summary>
        Public Event IsDirtyChanged As IPersistable.IsDirtyChangedEventHandler Implements IPersistable.IsDirtyChanged
        Private _isDirty As Boolean

        Public Property IsDirty As Boolean Implements IPersistable.IsDirty
            Get
                Return _isDirty
            End Get
            Set(value As Boolean)
                If _isDirty = value Then Return
                _isDirty = value
                NotifyPropertyChanged(NameOf(IsDirty))
                RaiseEvent IsDirtyChanged(Me)
            End Set
        End Property
    End Class
End Namespace
