' Describes one property that an action can set, reached by reflection as a chain from a root
' class type down to the property that holds the value. A root instance starts with an empty
' chain. Each nested instance copies its parent's name path and chain and extends both, so
' PathToBackingProperty lists the properties to read, in order, to reach the object that owns this
' one. SetPropertyFor walks that chain from a root object and then writes the converted value.
Imports System.Reflection

Namespace SpikemarkActions
    Public Class ActionableProperty
        ''' <summary>
        ''' Shared by every instance, so changing it changes the PathNameString of all of them at
        ''' once.
        ''' </summary>
        Public Shared PathNameSeparator As String = "."
        Private _ParentClassType As Type
        Private _BackingPropertyInfo As Reflection.PropertyInfo
        Private _ExposeToActionAttribute As ExposeToActionAttribute

        Private _IsNested As Boolean
        Private _PathName As List(Of String)
        Private _PathToBackingProperty As List(Of Reflection.PropertyInfo)

        ''' <summary>
        ''' Example: a parent with PathName [Axis], an empty chain and backing property Axis, plus a
        ''' property Speed, gives PathName [Axis, Speed], PathNameString Axis.Speed and a chain of
        ''' [Axis], so Speed is written on the value read from Axis.
        ''' </summary>
        Public Sub New(parentProperty As ActionableProperty, backingPropertyInfo As Reflection.PropertyInfo)
            _BackingPropertyInfo = backingPropertyInfo
            _ExposeToActionAttribute = backingPropertyInfo.GetCustomAttribute(Of ExposeToActionAttribute)
            ' Nested properties must carry the attribute, because the path name below is read from
            ' it.
            If ExposeToActionAttribute Is Nothing Then
                Throw New ArgumentException($"Property {backingPropertyInfo.Name} must be marked with the ExposeToAction attribute to be an ActionableProperty.")
            End If

            Dim name As String

            ' An empty or missing attribute Name falls back to the property's own name.
            If String.IsNullOrEmpty(ExposeToActionAttribute.Name) Then
                name = backingPropertyInfo.Name
            Else
                name = ExposeToActionAttribute.Name
            End If

            ' The parent's lists are copied rather than shared, so extending them here leaves the
            ' parent's path untouched.
            _PathName = New List(Of String)(parentProperty.PathName)
            PathName.Add(name)

            ' Every nested level keeps the root type, so SetPropertyFor always expects the
            ' outermost object.
            _ParentClassType = parentProperty.ParentClassType
            _PathToBackingProperty = New List(Of Reflection.PropertyInfo)(parentProperty.PathToBackingProperty)
            PathToBackingProperty.Add(parentProperty.BackingPropertyInfo)

            _IsNested = True
        End Sub

        ''' <summary>
        ''' The chain starts empty, so SetPropertyFor writes directly on the target object. The
        ''' given pathName list is kept as is rather than copied.
        ''' </summary>
        Public Sub New(pathName As List(Of String), parentClassType As Type, backingPropertyInfo As Reflection.PropertyInfo)
            _PathName = pathName
            _ParentClassType = parentClassType
            _BackingPropertyInfo = backingPropertyInfo
            _ExposeToActionAttribute = backingPropertyInfo.GetCustomAttribute(Of ExposeToActionAttribute)
            _PathToBackingProperty = New List(Of Reflection.PropertyInfo)
            _IsNested = False
        End Sub

        Public ReadOnly Property PropertyType As Type
            Get
                Return BackingPropertyInfo.PropertyType
            End Get
        End Property

        Public ReadOnly Property ParentClassType As Type
            Get
                Return _ParentClassType
            End Get
        End Property

        Public ReadOnly Property BackingPropertyInfo() As Reflection.PropertyInfo
            Get
                Return _BackingPropertyInfo
            End Get
        End Property

        Public ReadOnly Property ExposeToActionAttribute As ExposeToActionAttribute
            Get
                Return _ExposeToActionAttribute
            End Get
        End Property

        Public ReadOnly Property IsNested As Boolean
            Get
                Return _IsNested
            End Get
        End Property

        Public ReadOnly Property PathName As List(Of String)
            Get
                Return _PathName
            End Get
        End Property

        Public ReadOnly Property PathNameString As String
            Get
                Return String.Join(PathNameSeparator, PathName)
            End Get
        End Property

        Public ReadOnly Property PathToBackingProperty() As List(Of Reflection.PropertyInfo)
            Get
                Return _PathToBackingProperty
            End Get
        End Property

        Public ReadOnly Property DisplayName As String
            Get
                Return Me.ExposeToActionAttribute.DisplayName
            End Get
        End Property

        ''' <summary>
        ''' Prepends an outer hop so that traversal starts one level higher; PathName and
        ''' ParentClassType stay as they were.
        ''' </summary>
        Public Sub AddParentProperty(parentProperty As Reflection.PropertyInfo)
            Me.PathToBackingProperty.Insert(0, parentProperty)
        End Sub

        ''' <summary>
        ''' Checks run in this order: null target, target type against ParentClassType, then value
        ''' type. A value passes the last check if it already fits PropertyType or is IConvertible,
        ''' such as the text 2.5 for a Double property.
        ''' </summary>
        Public Sub SetPropertyFor(targetObject As Object, newPropValue As Object)
            If targetObject Is Nothing Then
                Throw New ArgumentNullException("Target object cannot be null.")
            End If

            If Not Me.ParentClassType.IsAssignableFrom(targetObject.GetType) Then
                Throw New ArgumentException($"The target object must be of type {Me.ParentClassType.Name}.")
            End If

            If Not Me.PropertyType.IsAssignableFrom(newPropValue.GetType) AndAlso Not TypeOf newPropValue Is IConvertible Then
                Throw New ArgumentException($"The new property value must be of type {Me.PropertyType.Name}.")
            End If

            Dim obj = targetObject

            ' Traverse the path to get the actual target object
            For Each propInfo In Me.PathToBackingProperty
                ' Each hop reads the next object down; a null at any hop stops before anything is
                ' written.
                obj = propInfo.GetValue(obj)
                If obj Is Nothing Then
                    Throw New ArgumentNullException($"The property {propInfo.Name} is null for the given object. Note that this may be a nested property.")
                End If
            Next

            ' Set the value of the backing property
            Try
                ' Conversion runs even for values that already fit. For a Double property, the
                ' text 2.5 becomes 2.5, while abc raises FormatException and is rethrown as
                ' ArgumentException; other exceptions, such as OverflowException, pass through.
                Dim value = Convert.ChangeType(newPropValue, Me.PropertyType)
                BackingPropertyInfo.SetValue(obj, value)
            Catch ex As InvalidCastException
                Throw New ArgumentException($"Value {newPropValue} cannot be cast to the expected type {Me.PropertyType} for property {PathName.Last}.")
            Catch ex As FormatException
                Throw New ArgumentException($"Value {newPropValue} has an invalid format for property {PathName.Last} of type {Me.PropertyType}.")
            End Try
        End Sub
    End Class
End Namespace
