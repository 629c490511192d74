' Decides whether part of a showstopper tree stays enabled while a node is being edited. It
' returns False only for the node whose name matches the one being edited. It returns True for
' every other node, and also when nothing is being edited.
Imports System.Globalization
Imports System.Windows.Data

Namespace Converters
Public Class DisableShowstopperRecursiveNode
    Implements IMultiValueConverter

    Public Function Convert(ByVal values() As Object,
                            ByVal targetType As Type,
                            ByVal parameter As Object,
                            ByVal culture As CultureInfo) _
        As Object Implements IMultiValueConverter.Convert

        ' values(0) is the node being edited and values(1) is the node this element shows; either
        ' becomes Nothing if it is not an IShowstopperNodeVM.
        Dim valueToCheck = TryCast(values(1), ViewModels.IShowstopperNodeVM)

        Dim viewedShowstopperNodeVM = TryCast(values(0), ViewModels.IShowstopperNodeVM)
        If viewedShowstopperNodeVM Is Nothing Then
            'If the value to edit is nothing, enable everything
            Return True
        End If

        ' Nodes are matched by Name, not by reference, so every node sharing the edited node's
        ' name is disabled.
        If viewedShowstopperNodeVM.Name = valueToCheck.Name Then
            'We are editing the item, we should disable the entire UI
            Return False
        End If

        'We are editing something different
        Return True
    End Function

    Public Function ConvertBack(ByVal value As Object,
                                            ByVal targetTypes() As Type,
                                            ByVal parameter As Object,
                                            ByVal culture As CultureInfo) _
        As Object() Implements IMultiValueConverter.ConvertBack
        ' ConvertBack returns a one-element array holding True.
        Return {True}
    End Function

End Class
End Namespace
