' Stand-in for the Microsoft.Xaml.Behaviors library (not available here): only the visual-tree helper
' that the WPF part calls.
Imports System.Collections.Generic
Imports System.Runtime.CompilerServices
Imports System.Windows
Imports System.Windows.Media

Namespace Microsoft.Xaml.Behaviors
    ''' <summary>
    ''' Walks the visual tree upwards.
    ''' </summary>
    Public Module DependencyObjectHelper

        ''' <summary>
        ''' The object itself, then its visual parent, that parent's parent, and so on up to the root.
        ''' </summary>
        <Extension>
        Public Iterator Function GetSelfAndAncestors(dependencyObject As DependencyObject) As IEnumerable(Of DependencyObject)
            While dependencyObject IsNot Nothing
                Yield dependencyObject
                dependencyObject = VisualTreeHelper.GetParent(dependencyObject)
            End While
        End Function

    End Module
End Namespace
