' Adds IDisposable to BaseCommand, leaving each subclass to define what Dispose releases.
Imports System
Namespace Commands
    Public MustInherit Class DisposableCommand
        Inherits BaseCommand
        Implements IDisposable

        Public MustOverride Sub Dispose() Implements IDisposable.Dispose
    End Class
End Namespace
