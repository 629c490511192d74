' Builds, at construction, a table of T's public methods that carry ExposeToActionAttribute, keyed
' by the attribute's DisplayName, but only if T itself carries the attribute; otherwise the table
' is empty. GetExpectedValueType, GetMethodInfo and GetExecuteFunction all look a method up by
' that key and throw ArgumentException when it is absent. GetMethodInfoByName returns Nothing
' instead. The function from GetExecuteFunction defers the work to ActionableMethod.ExecuteMethod,
' so the target's type is only checked when the returned action is called.
Imports System.Linq
Imports System.Reflection
Imports ZENLETIX.Logging

Namespace SpikemarkActions

''' <summary>
''' Defines the overall structure of methods that can be called on a class
''' </summary>
Public Class ActionableMethodsList(Of T)
    Implements IActionableList(Of T)

    Private Shared Function IsMethodActionable(ByVal methodInfo As MethodInfo) As Boolean
        Return [Attribute].IsDefined(methodInfo, GetType(ExposeToActionAttribute))
    End Function

    Private Shared Function IsClassActionable(ByVal type As Type)
        Return [Attribute].IsDefined(type, GetType(ExposeToActionAttribute))
    End Function

    Public Sub New()
        Dim classType As Type = GetType(T)

        ' With no attribute on T, the table stays empty, so every lookup but GetMethodInfoByName
        ' throws.
        If Not IsClassActionable(classType) Then
            ActionableMethods = New Dictionary(Of String, ActionableMethod)
            Return
        End If

        ActionableMethods = GetNestedActionableMethodsForType(classType)
    End Sub

    Private Property ActionableMethods As Dictionary(Of String, ActionableMethod)

    ''' <summary>
    ''' Returns a new list of the current keys on each call, so changing it does not alter the
    ''' table.
    ''' </summary>
    Public ReadOnly Property ActionableNames As List(Of String) Implements IActionableList(Of T).ActionableNames
        Get
            Return ActionableMethods.Keys.ToList()
        End Get
    End Property

    ''' <summary>
    ''' The expected value type is the method's return type.
    ''' </summary>
    Public Function GetExpectedValueType(methodName As String) As Type Implements IActionableList(Of T).GetExpectedValueType
        Dim actionableMethod As ActionableMethod = GetMethodInfoByName(methodName)
        If actionableMethod Is Nothing Then
            Throw New ArgumentException($"Method {methodName} is not found in the list of ActionableMethodNames.")
        End If
        Return actionableMethod.ReturnType
    End Function

    Public Function GetMethodInfoByName(methodName As String) As ActionableMethod
        Dim actionableMethod As ActionableMethod = Nothing
        ' TryGetValue leaves actionableMethod as Nothing when the name is absent, and that Nothing
        ' is returned.
        ActionableMethods.TryGetValue(methodName, actionableMethod)
        Return actionableMethod
    End Function

    Public Function GetExecuteFunction(methodName As String, value As Object) As Action(Of T) Implements IActionableList(Of T).GetExecuteFunction
        Dim actionCasted As ActionableMethod = GetMethodInfoByName(methodName)

        'this can be replaced with extra validation or error checking before the execute
        If actionCasted Is Nothing Then
            Throw New ArgumentException($"Method {methodName} is not found in the list of ActionableMethodNames.")
        End If

        ' The lambda captures actionCasted, so every call of the returned action runs the same
        ' method and overwrites its ReturnValue.
        Return Sub(targetObject As T) actionCasted.ExecuteMethod(targetObject)
    End Function

    Public Function GetMethodInfo(methodName As String) As MethodInfo Implements IActionableList(Of T).GetMethodInfo
        Dim actionableMethod As ActionableMethod = GetMethodInfoByName(methodName)
        If actionableMethod Is Nothing Then
            Throw New ArgumentException($"Method {methodName} is not found in the list of ActionableMethodNames.")
        End If
        Return actionableMethod.BackingMethodInfo
    End Function

    Public Function GetPropertyInfo(propertyName As String) As PropertyInfo Implements IActionableList(Of T).GetPropertyInfo
        Return Nothing
    End Function

    ''' <summary>
    ''' Currently only looks at the methods in this class. Can be easily enhanced to look at methods in its members
    ''' </summary>
    Private Function GetNestedActionableMethodsForType(ByVal targetType As Type, Optional sourceProperty As ActionableMethod = Nothing) As Dictionary(Of String, ActionableMethod)
        Dim propertyList As New Dictionary(Of String, ActionableMethod)

        If Not IsClassActionable(targetType) Then
            Return propertyList
        End If

        ' GetMethods returns public instance and static methods, inherited ones included, in no
        ' guaranteed order.
        Dim methodsForThisClass As List(Of Reflection.MethodInfo) = targetType.GetMethods().Where(Function(x) IsMethodActionable(x)).ToList()

        For Each methodInfo In methodsForThisClass
            Dim exposeToActionAttribute As ExposeToActionAttribute = methodInfo.GetCustomAttribute(Of ExposeToActionAttribute)
            ' An empty attribute Name falls back to the method's own name; this value forms the
            ' path, not the dictionary key.
            Dim displayName As String = If(String.IsNullOrEmpty(exposeToActionAttribute.Name), methodInfo.Name, exposeToActionAttribute.Name)

            Dim pathName As New List(Of String) From {displayName}
            Dim newActionableMethod As New ActionableMethod(pathName, GetType(T), methodInfo)
            ' Methods marked ExposeMembersOnly get an ActionableMethod built but are not added to
            ' the table.
            If exposeToActionAttribute.ExposeMembersOnly Then
                Continue For
            End If

            ' Keys are the attribute's DisplayName; when two methods share one, for example
            ' overloads, the first one found stays and each later one only logs a warning.
            Try
                propertyList.Add(newActionableMethod.DisplayName, newActionableMethod)
            Catch ex As ArgumentException
                ActivityLog.LogWarn(Me, $"Duplicate method name {newActionableMethod.PathNameString} found in actionable methods for type {targetType}. Only one will be included")
            End Try
        Next

        Return propertyList
    End Function
End Class
End Namespace
