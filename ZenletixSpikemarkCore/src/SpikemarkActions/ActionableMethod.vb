' Describes one method marked with ExposeToActionAttribute: its path, declaring type, MethodInfo
' and attribute, and runs it by reflection on a given object. ExecuteMethod checks the object's
' type, calls the method with no arguments and stores the result in ReturnValue, which therefore
' holds only the latest call's result.
Imports System.Reflection

Namespace SpikemarkActions
Public Class ActionableMethod
    Public Shared ReadOnly ActionableMethodPathNameSeparator As String = "."

    Public Sub New(pathName As List(Of String), parentClassType As Type, backingMethodInfo As MethodInfo)
        Me._PathName = pathName
        Me._ParentClassType = parentClassType
        Me._BackingMethodInfo = backingMethodInfo
        ' Nothing when the method lacks the attribute; DisplayName needs it to be set.
        Me._ExposeToActionAttribute = backingMethodInfo.GetCustomAttribute(Of ExposeToActionAttribute)()
    End Sub

    Private _ParentClassType As Type

    Public ReadOnly Property ParentClassType() As Type
        Get
            Return _ParentClassType
        End Get
    End Property

    Private _BackingMethodInfo As MethodInfo

    Public ReadOnly Property BackingMethodInfo() As MethodInfo
        Get
            Return _BackingMethodInfo
        End Get
    End Property

    Private _ExposeToActionAttribute As ExposeToActionAttribute

    Public ReadOnly Property ExposeToActionAttribute() As ExposeToActionAttribute
        Get
            Return _ExposeToActionAttribute
        End Get
    End Property

    Private _PathName As List(Of String)

    Public ReadOnly Property PathName() As List(Of String)
        Get
            Return _PathName
        End Get
    End Property


    ''' <summary>
    ''' Example: a path of {"Lights","On"} gives "Lights.On".
    ''' </summary>
    Public ReadOnly Property PathNameString() As String
        Get
            Return String.Join(ActionableMethodPathNameSeparator, Me.PathName)
        End Get
    End Property

    Public ReadOnly Property DisplayName() As String
        Get
            Return Me.ExposeToActionAttribute.DisplayName
        End Get
    End Property


    Public ReadOnly Property ReturnType() As Type
        Get
            Return BackingMethodInfo.ReturnType
        End Get
    End Property

    Private _returnValue As Object

    Public ReadOnly Property ReturnValue As Object
        Get
            Return _returnValue
        End Get
    End Property

    Public Sub ExecuteMethod(targetObject As Object)
        ' Cleared first, so a call that throws leaves ReturnValue as Nothing.
        _returnValue = Nothing
        ' A targetObject of Nothing fails here with NullReferenceException from GetType.
        If Not ParentClassType.IsAssignableFrom(targetObject.GetType) Then
            Throw New ArgumentException($"The target object must be of type {ParentClassType.Name}.")
        End If


        ' No arguments are passed, so only parameterless methods run; an exception thrown by the
        ' method arrives wrapped in TargetInvocationException.
        _returnValue = Me.BackingMethodInfo.Invoke(targetObject, Nothing)
    End Sub
End Class
End Namespace
