Namespace SpikemarkActions
    ''' <summary>
    ''' Implement this to provide a central means of looking up actions` execution delegates based on
    ''' a collection of action definitions.
    ''' </summary>
    ''' <typeparam name="T"></typeparam>
    Public Interface IActionableList(Of T)

        ''' <summary>
        ''' The names of all actions in the list.
        ''' </summary>
        ReadOnly Property ActionableNames As List(Of String)

        ''' <summary>
        ''' Gets the method to execute with the given value.
        ''' </summary>
        ''' <param name="propertyName">Name of the property to find execution action for.</param>
        ''' <param name="value">Value to be passed in to the action when invoked.  May be 
        ''' Object or SolverOperation.</param>
        ''' <returns>Null or Nothing if no execute action is found, else the Execution method to call.</returns>
        Function GetExecuteFunction(ByVal propertyName As String, ByVal value As Object) As Action(Of T)

        ''' <summary>
        ''' Returns the type of value that the requested property may accept.
        ''' </summary>
        ''' <param name="propertyName">Name of the property to find execution action for.</param>
        ''' <returns>Null or Nothing.  Otherwise the type of the parameter to pass to
        ''' Execution method found by <see cref="GetExecuteFunction"/>.  May also be
        ''' <see cref="SolverOperation"/></returns>
        ''' <remarks>This is to be used to validate the type of an expected value set.</remarks>
        Function GetExpectedValueType(ByVal propertyName As String) As Type

        ''' <summary>Gets the <see cref="PropertyInfo"/> for the backing property behind
        ''' the action if it is a <see cref="PropertyAction"/>.</summary>
        ''' <param name="propertyName">Name of the Action to get the backing property of.</param>
        ''' <returns>The <see cref="PropertyInfo"/> if found or Nothing.</returns>
        Function GetPropertyInfo(ByVal propertyName As String) As Reflection.PropertyInfo

        ''' <summary>Gets the <see cref="MethodInfo"/> for the backing method behind
        ''' the action if it is a <see cref="MethodAction"/>.</summary>
        ''' <param name="methodName">Name of the Action to get the backing method of.</param>
        ''' <returns>The <see cref="MethodInfo"/> if found or Nothing.</returns>
        Function GetMethodInfo(ByVal methodName As String) As Reflection.MethodInfo

    End Interface
End Namespace
