''' <summary>
''' Dirty flag, plus an event that passes the changed object when the flag changes.
''' </summary>
Public Interface IPersistable
    Event IsDirtyChanged(sender As IPersistable)
    Property IsDirty As Boolean
End Interface
