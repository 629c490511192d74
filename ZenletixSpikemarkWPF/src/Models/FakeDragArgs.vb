Imports System.Windows


Namespace Models
Public Class FakeDragArgs
    Implements ICCIDragArgs
    ''' these members are not needed for all tests, but they are needed for some tests
    Public Property RawDragEventArgs As DragEventArgs Implements ICCIDragArgs.RawDragEventArgs
    Public Property Data As IDataObject Implements ICCIDragArgs.Data
    Public Property Effects As DragDropEffects Implements ICCIDragArgs.Effects

End Class
End Namespace
