Imports System.Windows
Imports System.Windows.Data
Namespace Controls.Model_Parts.Base_Classes

    ''' <summary> Adds DataBinding functionality to ModelBase </summary>
    Public Class BindableModelBase
        Inherits ModelBase

#Region "Data Binding Methods"

        ''' <summary> Carries out Data Binding to a single source property url </summary>
        '''<param name="sourcePropertyName">array of strings defining source property including object and property(s)</param>
        '''  <param name="targetProperty">DependencyProperty on the target</param>
        '''  <param name="converter">converter for the binding </param>
        '''  <param name="source">source object of the binding statement </param>
        '''<remarks><paramref name="sourcePropertyName"/>Accepts one or more params listing the properties </remarks>
        '''  EG: DataFromVM.StageHandArray.Somepoiter.SomeArrayofhises.itemprop
        '''  Call: Bind(viewmodel.DataFromVM, LoadingSpandy.TextProperty, LoadingSpandy,  nothing, "StageHandArray", "Somepoiter", "SomeArrayofhises","itemprop")
        ''' <remarks>Same as above except defines a sourcepropertyName and assumes Binding = Me (self)</remarks>
        '''
        Protected Sub Bind(ByVal source As Object, ByVal targetProperty As DependencyProperty, ByVal converter As IValueConverter, ByVal ParamArray sourcePropertyName() As String)

            ' The target is this instance. The converter is still passed through to the overload
            ' with an explicit target.
            Bind(source, targetProperty, Me, converter, sourcePropertyName)

        End Sub

        ''' <summary> Carries out Data Binding to a single source property url </summary>
        '''<param name="sourcePropertyName">array of strings defining source property including object and property(s)</param>
        '''  <param name="target">Target object of the binding statement</param>
        '''  <param name="targetProperty">DependencyProperty on the target</param>
        '''  <param name="converter">converter for the binding </param>
        '''  <param name="source">source object of the binding statement </param>
        ''' <remarks> The following calls the overload with a converter parameter of Nothing and the sourcePropertyName array. </remarks>
        '''
        Protected Sub Bind(ByVal source As Object, ByVal targetProperty As DependencyProperty, ByVal target As DependencyObject, ByVal converter As IValueConverter, ByVal ParamArray sourcePropertyName() As String)
            ' The converter parameter is always Nothing here. The String() array is handed on as
            ' the ParamArray itself, so it is not wrapped a second time.
            Bind(source, targetProperty, target, converter, Nothing, sourcePropertyName)
        End Sub


        ''' <summary> Carries out Data Binding to a single source property URL but needs objects and params on Target </summary>
        ''' <param name="sourcePropertyName">array of strings defining source property (UUIDs for zenletixObjects, or property classification for non zenletixObjects)</param>
        '''   <param name="target">Target object from binding property comparison</param>
        '''  <param name="targetProperty">DependencyProperty on the target</param>
        '''  <param name="converter">converter for the binding </param>
        '''  <param name="source"> source object from property comparison </param>
        ''' <remarks> This version will accept a parameter set for the binding to create the binding attribute.  </remarks>
        '''
        Protected Sub Bind(ByVal source As Object, ByVal targetProperty As DependencyProperty, ByVal target As DependencyObject, ByVal converter As IValueConverter, converterParameter As Object, ByVal ParamArray sourcePropertyName() As String)

            ' The path segments are joined with dots, so ("StageHandArray", "Somepoiter",
            ' "itemprop") becomes the path "StageHandArray.Somepoiter.itemprop", resolved against
            ' source.
            Dim sourceBinding = New Binding(BuildString(sourcePropertyName))
            sourceBinding.Source = source
            sourceBinding.Converter = converter
            sourceBinding.ConverterParameter = converterParameter
            ' SetBinding replaces any binding or local value already on targetProperty of target.
            BindingOperations.SetBinding(target, targetProperty, sourceBinding)

        End Sub

        ''' <summary> Enables a multibinding to occur to a target of multiple source properties. Requires a converter between data source and
        ''' non native destination </summary>
        ''' <param name="targetProperty">property to set the data to</param>
        ''' <param name="target">containing object</param>
        ''' <param name="source">source to take data from</param>
        ''' <param name="sourcePropertyNames">list of properties of the source object</param>
        ''' <param name="converter">converts the data into a format suitable for the targetObject</param>
        ''' <remarks></remarks>
        Protected Sub MultiBind(ByVal sourcePropertyNames As String(), ByVal source As Object, ByVal targetProperty As DependencyProperty, ByVal target As DependencyObject, ByVal converter As IMultiValueConverter)
            ' Every child binding reads from the same source. The converter receives the values in
            ' the same order as sourcePropertyNames.
            Dim mb = New MultiBinding
            mb.Converter = converter
            For Each item In sourcePropertyNames
                Dim b = New Binding(item)
                b.Source = source
                mb.Bindings.Add(b)
            Next
            BindingOperations.SetBinding(target, targetProperty, mb)
        End Sub

        ''' <summary>
        ''' sourcePropertyNames and sources are parallel arrays paired by index. sources must be at
        ''' least as long as sourcePropertyNames or an IndexOutOfRangeException is thrown; extra
        ''' sources are ignored.
        ''' </summary>
        Protected Sub MultiBind(ByVal sourcePropertyNames As String(), ByVal sources As Object(), ByVal targetProperty As DependencyProperty, ByVal target As DependencyObject, ByVal converter As IMultiValueConverter)
            Dim mb = New MultiBinding
            mb.Converter = converter

            For index = 0 To sourcePropertyNames.Length - 1
                Dim b = New Binding(sourcePropertyNames(index))
                b.Source = sources(index)
                mb.Bindings.Add(b)
            Next


            ' SetBinding replaces any binding or local value already on targetProperty.
            BindingOperations.SetBinding(target, targetProperty, mb)
        End Sub

        ''' <summary>	 Takes string array to be combined into single URL </summary>
        ''' <param name="names">array of strings (in order) to be combined into a single result URL string</param>
        Public Shared Function BuildString(ByVal ParamArray names() As String) As String
            ' An empty array returns "". For ("A", "B", "C") the result is "A.B.C".
            Dim result As String = ""
            If names.Length < 1 Then Return result
            result = names(0)
            ' UBound is Length - 1, so a single name comes back unchanged with no dot added.
            For i = 1 To UBound(names)
                result = result & "." & names(i)
            Next
            Return result

        End Function

#End Region

    End Class

End Namespace
