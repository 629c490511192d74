' Decides whether an element bound to a data object may edit it. The element is passed as the
' binding value and the dependency property as the parameter. The converter takes that property's
' binding path, finds the property of the same name on the element's DataContext, and returns the
' IsAuthorized value of an AuthorizationAspect on the property's setter. Every missing piece
' yields True, so the element stays enabled. IsAuthorizedByCheck instead attempts a real set and
' treats an UnauthorizedAccessException, thrown directly or wrapped, as a denial.
Imports System.Windows
Imports System.Windows.Data
Imports System.Windows.Media
Imports Zenletix.SpikemarkCore
Imports Zenletix.SpikemarkCore.Auth.Aspects
Imports System.Reflection

''' <summary>
''' Convert a property that was decorated with an [AuthorizationAspect]
''' to a boolean value based on the current user's permissions
''' <para>THIS CONVERTER ONLY WORKS IF IT IS INSIDE OF A PANEL
''' THAT POSSESSES A DATACONTEXT.</para>
''' <para>This converter only works with [AuthorizationAspect]    </para>
''' </summary>
''' <remarks></remarks>
Public Class SecuredFrameworkElementToIsAuthorizedConverter

Implements IValueConverter

    Public Function Convert(ByVal value As Object, _
                            ByVal targetType As System.Type, _
                            ByVal parameter As Object, _
                            ByVal culture As System.Globalization.CultureInfo) _
        As Object Implements System.Windows.Data.IValueConverter.Convert

        ' Expects the element itself, as supplied by a RelativeSource Self binding.
        Dim frameworkElement As FrameworkElement = TryCast(value, FrameworkElement)
        Dim dependencyProperty As DependencyProperty = TryCast(parameter, DependencyProperty)

        ' Inputs of the wrong type give True, which leaves the element enabled.
        If (frameworkElement Is Nothing OrElse dependencyProperty Is Nothing) Then
            Return True
        End If

        Dim dataContext As Object = frameworkElement.DataContext
        Dim expression As BindingExpression = frameworkElement.GetBindingExpression(dependencyProperty)

        If (Not (expression Is Nothing) AndAlso Not (dataContext Is Nothing)) Then

            ' The path text is used as a single property name. For a path of "Name", the
            ' DataContext's Name property is checked. A nested path such as "Owner.Name" matches
            ' no property and yields True.
            Dim propName As String = expression.ParentBinding.Path.Path
            Dim propInfo As PropertyInfo = dataContext.GetType().GetProperty(propName)
            If propInfo Is Nothing Then
                Return True
            End If


            Return IsAuthorizedByPermission(propInfo)

        Else
            Return True
        End If

    End Function

    Public Function IsAuthorizedByPermission(ByVal propInfo As System.Reflection.PropertyInfo) As Boolean
        ' GetSetMethod returns only a public setter; a read-only property or one with a non-public
        ' setter gives Nothing and counts as authorized.
        Dim setter As System.Reflection.MethodInfo = propInfo.GetSetMethod()
        If setter Is Nothing Then
            Return True
        Else
            ' The aspect is read from the setter method, not from the property, so it only counts
            ' when applied to the setter.
            Dim authAspect As AuthorizationAspect = _
                DirectCast(Attribute.GetCustomAttribute(setter, _
                GetType(AuthorizationAspect)), _
                AuthorizationAspect)

            If authAspect Is Nothing Then
                Return True
            Else
                ' The aspect's own IsAuthorized result is returned unchanged.
                Return authAspect.IsAuthorized
            End If
        End If
    End Function

    ''' <summary>
    ''' Test to see if a property could set with no exceptions
    ''' </summary>
    ''' <param name="propInfo"></param>
    ''' <returns></returns>
    ''' <remarks>Slow solution, do not use unless it's been tested</remarks>
    Public Function IsAuthorizedByCheck(ByVal propInfo As System.Reflection.PropertyInfo, ByVal dataItem As Object) As Boolean
        Try
            ' Writes the current value back, so a successful set leaves the data as it was,
            ' although the setter's code still runs.
            propInfo.SetValue(dataItem, propInfo.GetValue(dataItem, Nothing), Nothing)
            Return True
            'This should only happen on a set, which is not allowed
        Catch ex As System.UnauthorizedAccessException
            Return False
        Catch ex As System.Runtime.CompilerServices.RuntimeWrappedException
            ' Covers a denial thrown as a non-Exception object and wrapped by the runtime.
            If TypeOf (ex.WrappedException) Is System.UnauthorizedAccessException Then
                Return False
            Else
                Throw
            End If
        Catch ex As System.Reflection.TargetInvocationException
            ' Reflection wraps exceptions thrown by the setter in TargetInvocationException, so
            ' the inner exception is examined.
            If TypeOf (ex.InnerException) Is System.UnauthorizedAccessException Then
                Return False
            Else
                Throw
            End If
        Catch ex As Exception
            Throw
        End Try
    End Function

    Private Function FindParentWithDataContext(ByVal element As FrameworkElement) As FrameworkElement
        Dim parent As FrameworkElement = DirectCast(element.Parent, FrameworkElement)
        While Not parent Is Nothing AndAlso parent.DataContext Is Nothing
            parent = TryCast(VisualTreeHelper.GetParent(parent), FrameworkElement)
        End While
        Return parent
    End Function

    Public Function ConvertBack(ByVal value As Object, _
                                ByVal targetType As System.Type, _
                                ByVal parameter As Object, _
                                ByVal culture As System.Globalization.CultureInfo _
                                ) As Object Implements System.Windows.Data.IValueConverter.ConvertBack
        ' One-way only: a value is never pushed back through this converter.
        Throw New NotSupportedException
    End Function
End Class
