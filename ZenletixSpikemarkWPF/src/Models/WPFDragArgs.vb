' Wraps a WPF DragEventArgs behind ICCIDragArgs. Data and Effects read through to the wrapped
' event, and setting Effects writes into it, so the value WPF sees changes. The Data setter
' discards any value.
Imports System.Windows

Namespace Models

    Public Class WPFDragArgs
        Implements ICCIDragArgs

        Public Sub New(e As DragEventArgs)
            RawDragEventArgs = e
        End Sub

        Public Property RawDragEventArgs As DragEventArgs Implements ICCIDragArgs.RawDragEventArgs

        Public Property Data As IDataObject Implements ICCIDragArgs.Data
            Get
                Return RawDragEventArgs.Data
            End Get
            Private Set(value As IDataObject)
            End Set
        End Property

        Public Property Effects As DragDropEffects Implements ICCIDragArgs.Effects
            Get
                Return RawDragEventArgs.Effects
            End Get
            Set(value As DragDropEffects)
                RawDragEventArgs.Effects = value
            End Set
        End Property

    End Class
End Namespace
