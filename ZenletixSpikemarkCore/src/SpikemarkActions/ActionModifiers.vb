' Defines two actions that apply a stored update delegate to a target Playback or Motor, and a
' reflection-built catalogue of the properties marked with ExposeToActionAttribute. Each action
' takes its IActionableList either from ActionablePool or from the caller. The catalogue walks
' attributed types recursively and keys each ActionableProperty by its DisplayName.
' GetExecuteFunction turns a property name and a raw value into an Action(Of T) that sets that
' property on a target. DoExecution invokes ExecuteUpdate on the target only when both are
' present, and the attribute's Name and ExposeMembersOnly settings decide naming and which levels
' get listed.
Imports System.Reflection
Imports ZENLETIX.Logging
Imports Zenletix.SpikemarkCore.GoableCollections

Namespace SpikemarkActions

''' <summary>
''' Action whose target is a Playback; its Name includes the playback's Number when a target is set.
''' </summary>
Public Class PlaybackUpdateAction
    Inherits BaseSpikemarkAction(Of Playback)

    Private _targetPlayback As Playback

    Public Sub New()
        ' Chains to the one-argument constructor, so the action has no target and gets a fresh
        ' Guid.
        Me.New(Nothing)
    End Sub

    ''' <summary>
    ''' Assigns the field directly, so no property-changed or tree-updating events fire here;
    ''' ExecuteUpdate starts as Nothing, so DoExecution returns False until something assigns it.
    ''' </summary>
    Public Sub New(targetPlayback As Playback)
        MyBase.New(New GoableCollection, Guid.NewGuid)
        _targetPlayback = targetPlayback
        Me.ExecuteUpdate = Nothing
        _actionableList = ActionablePool.GetActionableProperties(Of Playback)()
    End Sub

    ''' <summary>
    ''' Goes through the TargetPlayback setter, so a non-Nothing target raises NotifyPropertyChanged
    ''' and RaiseTreeIsUpdatingEvent during construction, because the field starts out Nothing.
    ''' </summary>
    Public Sub New(targetPlayback As Playback, id As Guid)
        MyBase.New(New GoableCollection, id)
        Me.TargetPlayback = targetPlayback
        Me.ExecuteUpdate = Nothing
        _actionableList = ActionablePool.GetActionableProperties(Of Playback)()
    End Sub

    ''' <summary>
    ''' Uses the caller's list instead of asking ActionablePool; Duplicate relies on this so the
    ''' copy shares the source's list.
    ''' </summary>
    Public Sub New(targetPlayback As Playback, actionableExecuteProvider As IActionableList(Of Playback))
        MyBase.New(New GoableCollection, Guid.NewGuid)
        _targetPlayback = targetPlayback
        Me.ExecuteUpdate = Nothing
        _actionableList = actionableExecuteProvider
    End Sub


    Public Property TargetPlayback As Playback
        Get
            Return _targetPlayback
        End Get
        Set(value As Playback)
            ' Reference comparison, so assigning the same instance again raises no events.
            If value IsNot _targetPlayback Then
                _targetPlayback = value
                NotifyPropertyChanged("TargetPlayback")
                RaiseTreeIsUpdatingEvent()
            End If
        End Set
    End Property

    Public Overrides ReadOnly Property Name As String
        Get
            If TargetPlayback Is Nothing Then
                Return "Playback Update Action"
            Else
                Return $"Playback {TargetPlayback.Number} Update Action"
            End If
        End Get
    End Property

    ''' <summary>
    ''' Input that is not a PlaybackUpdateAction is ignored without error; otherwise the target is
    ''' taken over and the other action's actionable name and value are passed to SetProperty.
    ''' </summary>
    Public Overrides Sub CopyFrom(otherGoable As IGoable)
        Dim otherAction As PlaybackUpdateAction = TryCast(otherGoable, PlaybackUpdateAction)
        If otherAction IsNot Nothing Then
            Me.TargetPlayback = otherAction.TargetPlayback
            SetProperty(otherAction.SetActionableName, otherAction.SetPropertyValue)
        End If
    End Sub

    ''' <summary>
    ''' Builds the copy with the same target and list, runs CopyFrom, then attaches the new
    ''' executor; unlike MotorUpdateAction.Duplicate, ExecuteUpdate is not assigned directly before
    ''' CopyFrom.
    ''' </summary>
    Public Overrides Function Duplicate(Optional newExecutor As IGoable = Nothing) As IGoable
        Dim duplicateAction As New PlaybackUpdateAction(Me.TargetPlayback, _actionableList)
        duplicateAction.CopyFrom(Me)
        duplicateAction.Executor = newExecutor
        Return duplicateAction
    End Function

    Public Overrides Sub AddToSequenceStep(sequenceStep As SequenceStep)
        sequenceStep.AddPlaybackAction(Me)
    End Sub

    ''' <summary>
    ''' Returns False with no side effects when the delegate or the target is missing; True means
    ''' the delegate was invoked once on the target.
    ''' </summary>
    Protected Overrides Function DoExecution() As Boolean
        If Me.ExecuteUpdate Is Nothing Then
            Return False
        End If
        If Me.TargetPlayback Is Nothing Then
            Return False
        End If
        ExecuteUpdate.Invoke(TargetPlayback)
        Return True
    End Function

End Class

''' <summary>
''' Counterpart of PlaybackUpdateAction for a Motor; its Name uses the motor's Name.
''' </summary>
Public Class MotorUpdateAction
    Inherits BaseSpikemarkAction(Of Motor)

    Private _targetMotor As Motor

    Public Sub New()
        Me.New(Nothing)
    End Sub

    ''' <summary>
    ''' Unlike the other constructors, this one assigns through the TargetMotor setter, so a
    ''' non-Nothing motor raises change and tree-updating events.
    ''' </summary>
    Public Sub New(targetMotor As Motor, id As Guid)
        MyBase.New(New GoableCollection, id)
        Me.TargetMotor = targetMotor
        Me.ExecuteUpdate = Nothing
        _actionableList = ActionablePool.GetActionableProperties(Of Motor)()
    End Sub

    Public Sub New(targetMotor As Motor)
        MyBase.New(New GoableCollection, Guid.NewGuid)
        _targetMotor = targetMotor
        Me.ExecuteUpdate = Nothing
        _actionableList = ActionablePool.GetActionableProperties(Of Motor)()
    End Sub

    Public Sub New(targetMotor As Motor, actionableExecuteProvider As IActionableList(Of Motor))
        MyBase.New(New GoableCollection, Guid.NewGuid)
        _targetMotor = targetMotor
        ExecuteUpdate = Nothing
        _actionableList = actionableExecuteProvider
    End Sub


    Public Overrides ReadOnly Property Name As String
        Get
            If TargetMotor Is Nothing Then
                Return "Motor Update Action"
            Else
                Return $"{TargetMotor.Name} Update Action"
            End If
        End Get
    End Property

    Public Property TargetMotor As Motor
        Get
            Return _targetMotor
        End Get
        Set(value As Motor)

            ' Reference comparison; re-assigning the same Motor instance raises no events.
            If value IsNot _targetMotor Then
                _targetMotor = value
                NotifyPropertyChanged("TargetMotor")
                RaiseTreeIsUpdatingEvent()
            End If
        End Set
    End Property

    Public Overrides Sub CopyFrom(otherGoable As IGoable)
        Dim otherAction As MotorUpdateAction = TryCast(otherGoable, MotorUpdateAction)

        If otherAction IsNot Nothing Then
            Me.TargetMotor = otherAction.TargetMotor
            SetProperty(otherAction.SetActionableName, otherAction.SetPropertyValue)
        End If
    End Sub

    Public Overrides Function Duplicate(Optional newExecutor As IGoable = Nothing) As IGoable
        Dim duplicateAction As New MotorUpdateAction(Me.TargetMotor, _actionableList)
        ' This Duplicate copies ExecuteUpdate before CopyFrom and sets Executor afterwards.
        duplicateAction.ExecuteUpdate = Me.ExecuteUpdate
        duplicateAction.CopyFrom(Me)
        duplicateAction.Executor = newExecutor
        Return duplicateAction
    End Function

    Public Overrides Sub AddToSequenceStep(sequenceStep As SequenceStep)
        sequenceStep.AddMotorAction(Me)
    End Sub

    ''' <summary>
    ''' Both the delegate and the target must be set, or nothing runs and False is returned.
    ''' </summary>
    Protected Overrides Function DoExecution() As Boolean
        If Me.ExecuteUpdate Is Nothing Then Return False
        If Me.TargetMotor Is Nothing Then Return False

        ExecuteUpdate.Invoke(TargetMotor)
        Return True
    End Function

End Class

Public Class NonActionableProperty(Of T)

End Class

''' <summary>
''' Builds its property map once, in the constructor, from the attributes on T and on the types of
''' its attributed properties, recursively.
''' </summary>
Public Class ActionablePropertiesList(Of T)
    Implements IActionableList(Of T)
#Region "Public Methods"
    ''' <summary>
    ''' Splits a path string on the separator; ConvertPathNameToString reverses it as long as no
    ''' segment contains the separator itself.
    ''' </summary>
    Public Shared Function GetSplitPropertyName(propName As String) As List(Of String)
        Return propName.Split(ActionableProperty.PathNameSeparator).ToList()
    End Function

    Public Shared Function ConvertPathNameToString(pathName As List(Of String)) As String
        Return String.Join(ActionableProperty.PathNameSeparator, pathName)
    End Function

    ''' <summary>
    ''' Attribute.IsDefined also searches inherited members, so an attribute declared on an
    ''' overridden base property still counts.
    ''' </summary>
    Private Shared Function IsPropertyActionable(propInfo As PropertyInfo) As Boolean
        Return Attribute.IsDefined(propInfo, GetType(ExposeToActionAttribute))
    End Function

    ''' <summary>
    ''' Also searches base classes, so a subclass of an attributed class is treated as actionable.
    ''' </summary>
    Private Shared Function IsClassActionable(classType As Type)
        Return Attribute.IsDefined(classType, GetType(ExposeToActionAttribute))
    End Function

#End Region
#Region "New/Initialize"
    Public Sub New()
        PopulateAllNestedActionables()
    End Sub
#End Region
#Region "Properties & Fields"
    ''' <summary>
    ''' Returns a fresh list on each call, so callers may change it without affecting the map.
    ''' </summary>
    Public ReadOnly Property ActionableNames As List(Of String) Implements IActionableList(Of T).ActionableNames
        Get
            Return ActionableProperties.Keys.ToList()
        End Get
    End Property

    Protected Property ActionableProperties As Dictionary(Of String, ActionableProperty)

    Private _propertyUpdateAction As Action(Of T)
#End Region
    ''' <summary>
    ''' Precondition: the name must be one of ActionableNames, because an unknown name makes
    ''' GetPropertyInfoByName return Nothing.
    ''' </summary>
    Public Function GetExpectedValueType(propertyName As String) As Type Implements IActionableList(Of T).GetExpectedValueType
        Return GetPropertyInfoByName(propertyName).PropertyType
    End Function

    ''' <summary>
    ''' Returns Nothing for an unknown name instead of throwing.
    ''' </summary>
    Public Function GetPropertyInfoByName(propertyName As String) As ActionableProperty
        Dim propInfo As ActionableProperty = Nothing
        ActionableProperties.TryGetValue(propertyName, propInfo)
        Return propInfo
    End Function

    ''' <summary>
    ''' Converts the value when the delegate is built, so a bad value fails here rather than when
    ''' the action runs; for example "5" for an Integer property becomes 5, "abc" fails as
    ''' FormatException, and Nothing for a value type fails as InvalidCastException.
    ''' </summary>
    Public Function GetExecuteFunction(propertyName As String, value As Object) As Action(Of T) Implements IActionableList(Of T).GetExecuteFunction

        Dim propInfo As ActionableProperty = GetPropertyInfoByName(propertyName)
        If propInfo Is Nothing Then Throw New ArgumentException($"Property {propertyName} is not found in the list of ActionablePropertyNames.")

        Dim expectedType As Type = propInfo.PropertyType
        Dim convertedValue As Object

        Try
            convertedValue = Convert.ChangeType(value, expectedType)
        Catch ex As InvalidCastException
            ' An OverflowException, for example "300" for a Byte property, is not one of the
            ' caught types and passes out unchanged.
            Throw New ArgumentException($"Value {value} cannot be cast to the expected type {expectedType} for property {propertyName}.")
        Catch ex As FormatException
            Throw New ArgumentException($"Value {value} has an invalid format for property {propertyName} of type {expectedType}.")
        End Try


        ' The closure captures the converted value, so every invocation writes that same value to
        ' whichever target it is given.
        Return Sub(targetObject) propInfo.SetPropertyFor(targetObject, convertedValue)
    End Function

    ''' <summary>
    ''' Same precondition as GetExpectedValueType: the name must be known.
    ''' </summary>
    Public Function GetPropertyInfo(propertyName As String) As System.Reflection.PropertyInfo Implements IActionableList(Of T).GetPropertyInfo
        Return GetPropertyInfoByName(propertyName).BackingPropertyInfo
    End Function

    ''' <summary>
    ''' Methods are not catalogued, so this returns Nothing for every name.
    ''' </summary>
    Public Function GetMethodInfo(methodName As String) As System.Reflection.MethodInfo Implements IActionableList(Of T).GetMethodInfo
        Return Nothing
    End Function

    Private Sub PopulateAllNestedActionables()

        Dim baseType As Type
        baseType = GetType(T)

        ' A T without the attribute yields an empty map, so ActionableNames is empty rather than
        ' Nothing.
        If Not IsClassActionable(baseType) Then
            ActionableProperties = New Dictionary(Of String, ActionableProperty)
        Else
            ActionableProperties = GetNestedActionablePropertiesForType(baseType)
        End If
    End Sub

    ''' <summary>
    ''' Recursion step; sourceProperty is the parent entry, from which nested entries build their
    ''' path.
    ''' </summary>
    Private Function GetNestedActionablePropertiesForType(targetType As Type, Optional sourceProperty As ActionableProperty = Nothing) As Dictionary(Of String, ActionableProperty)
        ' Check if the targetType is an actionable class
        If Not IsClassActionable(targetType) Then
            Return New Dictionary(Of String, ActionableProperty)
        End If

        ' Get actionable properties for the current targetType
        Dim actionablePropInfos = targetType.GetProperties().Where(AddressOf IsPropertyActionable).ToList()

        ' Initialize a dictionary to store the nested actionable properties
        Dim nestedActionableProperties As New Dictionary(Of String, ActionableProperty)

        ' Iterate through actionable properties and collect each one with its nested properties
        For Each propInfo As PropertyInfo In actionablePropInfos
            ' Get the name from the [ExposeToAction] attribute or default to the property name
            Dim exposeAttribute = CType(propInfo.GetCustomAttribute(GetType(ExposeToActionAttribute)), ExposeToActionAttribute)
            ' A null or empty attribute Name falls back to the CLR property name.
            Dim propName = If(String.IsNullOrEmpty(exposeAttribute.Name), propInfo.Name, exposeAttribute.Name)

            ' Create an ActionableProperty for the current property and add it to the dictionary
            Dim currentProperty As ActionableProperty
            If sourceProperty IsNot Nothing Then
                currentProperty = New ActionableProperty(sourceProperty, propInfo)
            Else
                'Each ActionablePropertiesList(Of T) represents the top level of a nested structure
                Dim pathName As List(Of String) = New List(Of String) From {propName}
                ' Top-level entries have a one-segment path and record T as their owner type.
                currentProperty = New ActionableProperty(pathName, GetType(T), propInfo)
            End If

            ' With ExposeMembersOnly the property itself is not listed, but the recursion below
            ' still lists its attributed members.
            If Not exposeAttribute.ExposeMembersOnly Then
                Try
                    ' Dictionary.Add throws ArgumentException on a duplicate key; the first entry
                    ' is kept and a warning is logged instead.
                    nestedActionableProperties.Add(currentProperty.DisplayName, currentProperty)
                Catch ex As ArgumentException
                    'if this occurs, then actual paths will be duplicated.
                    ActivityLog.LogWarn(Me,
                                        $"Duplicate property name {currentProperty.PathNameString} found in actionable properties for type {targetType}. Only one will be included")
                End Try
            End If


            ' Check if the current property's type is an actionable class
            Dim nestedProperties = GetNestedActionablePropertiesForType(propInfo.PropertyType, currentProperty)

            ' Add the nested actionable properties to the dictionary
            Dim beforeCount = nestedActionableProperties.Count + nestedProperties.Count
            ' GroupBy keeps the first pair for each key, so entries already collected win over
            ' nested ones; for example, 3 existing plus 2 nested with one clashing key gives 4
            ' entries.
            nestedActionableProperties = nestedActionableProperties.Union(nestedProperties).GroupBy(Function(pair) pair.Key).ToDictionary(Function(group) group.Key, Function(group) group.First().Value)
            ' In that example beforeCount is 5 and the merged count is 4, so the warning is
            ' logged.
            If beforeCount <> nestedActionableProperties.Count Then
                ActivityLog.LogWarn(Me, $"Duplicate property name found in actionable properties for types {targetType} and {GetType(T)}. Extra properties have been removed.")
            End If
        Next

        Return nestedActionableProperties
    End Function

End Class

''' <summary>
''' Attribute that will cause the class/property/method to be exposed to actions
''' </summary>
''' <remarks>
''' This attribute will be used on classes where the property sent to the action should be of
''' one type(e.g. int, float, string, bool ). Thus if the property is a composite/complex object,
''' then it will not work as intended. 
''' </remarks>
<AttributeUsage(AttributeTargets.Class Or AttributeTargets.Property Or AttributeTargets.Method, AllowMultiple:=False, inherited:=True)>
Public Class ExposeToActionAttribute : Inherits Attribute
    ''' <summary>
    ''' With no name given, the catalogue uses the property's own name (see
    ''' GetNestedActionablePropertiesForType).
    ''' </summary>
    Public Sub New()
        _name = Nothing
    End Sub
    Public Sub New(name As String)
        _name = name
    End Sub

    Private Property _name As String
    ''' <summary>
    ''' The property name to report through the action execution
    ''' </summary>
    ''' <value>Property name to be exported in the Actionables maps</value>
    Public Property Name As String
        Get
            Return _name
        End Get
        Set
            _name = Value
        End Set
    End Property

    Dim _displayName As String = ""
    Public Property DisplayName As String
        Get
            ' An empty display name falls back to Name, which can itself be Nothing.
            If _displayName = "" Then
                Return _name
            End If
            Return _displayName
        End Get
        Set
            _displayName = Value
        End Set
    End Property


    ''' <summary>
    ''' Mark this value that it is to be used with IsDouble
    ''' </summary>
    Public Property IsDouble As Boolean = False
    Public Property MinDoubleValue As Double
    Public Property MaxDoubleValue As Double

    ''' <summary>
    ''' Mark this value that it is to be used with IsInt
    ''' </summary>
    Public Property IsInt As Boolean = False
    Public Property MinIntValue As Integer
    Public Property MaxIntValue As Integer

    Private _flattenPathName As Boolean = False

    Private _exposeMembersOnly As Boolean = False
    ''' <summary>
    ''' Read by GetNestedActionablePropertiesForType to list only the members of the marked
    ''' property.
    ''' </summary>
    Public Property ExposeMembersOnly As Boolean
        Get
            Return _exposeMembersOnly
        End Get
        Set(value As Boolean)
            _exposeMembersOnly = value
        End Set
    End Property
End Class

End Namespace
