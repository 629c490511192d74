' Stands in, at run time only, for System.Windows.Application of WPF's PresentationFramework,
' which Mono does not have. Nothing compiles against this assembly.
Imports System.Windows.Threading

Namespace System.Windows
    ''' <summary>
    ''' No WPF application runs under Mono, so there is never a current one. The Dispatcher the
    ''' callers read comes from DispatcherObject in WindowsBase.
    ''' </summary>
    Public Class Application
        Inherits DispatcherObject

        ''' <summary>
        ''' Always Nothing here, as in WPF before an Application is created.
        ''' </summary>
        Public Shared ReadOnly Property Current As Application
            Get
                Return Nothing
            End Get
        End Property

    End Class
End Namespace
