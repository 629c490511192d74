Imports System.Windows
Imports System.Windows.Controls

Namespace Controls
''' <summary>
''' Picks a template keyed by the item's open generic type, so one template keyed on TreeNode`1
''' serves every TreeNode(Of T).
''' </summary>
Public Class OpenGenericTypeDataTemplateSelector
	Inherits DataTemplateSelector
	''' <summary>
	''' When overridden in a derived class, returns a <see cref="T:System.Windows.DataTemplate"/> based on custom logic.
	''' </summary>
	''' <returns>
	''' Returns a <see cref="T:System.Windows.DataTemplate"/> or null. The default value is null.
	''' </returns>
	''' <param name="item">The data object for which to select the template.</param><param name="container">The data-bound object.</param>
	Public Overrides Function SelectTemplate(ByVal item As Object, ByVal container As DependencyObject) As DataTemplate
		Dim element As FrameworkElement = TryCast(container, FrameworkElement)
		' Non-generic items, containers that are not FrameworkElements, and missing resources all
		' give Nothing, which leaves the default template choice.
		If item IsNot Nothing AndAlso element IsNot Nothing AndAlso item.GetType().IsGenericType Then
			Dim genericType As Type = item.GetType().GetGenericTypeDefinition()
			Dim templateKey As DataTemplateKey = New DataTemplateKey(genericType)
			Return TryCast(element.TryFindResource(templateKey), DataTemplate)
		End If
		Return Nothing
	End Function
End Class
End Namespace
