' Stands in, at run time only, for System.Windows.Data.BindingOperations of WPF's
' PresentationFramework, which Mono does not have. Nothing compiles against this assembly.
Namespace System.Windows.Data
    ''' <summary>
    ''' Outside WPF no binding reads the collections, so there is nothing to synchronize.
    ''' </summary>
    Public NotInheritable Class BindingOperations

        Private Sub New()
        End Sub

        ''' <summary>
        ''' WPF only records the lock that guards the collection for its bindings; with no
        ''' bindings here it does nothing.
        ''' </summary>
        Public Shared Sub EnableCollectionSynchronization(collection As IEnumerable, lockObject As Object)
        End Sub

    End Class
End Namespace
