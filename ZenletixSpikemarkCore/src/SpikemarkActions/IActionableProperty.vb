' Describes a property exposed to actions: its path, its reflected PropertyInfo, the exposing
' attribute and the parent type. It also supplies a two-argument setter delegate.
Imports System.Reflection
Imports Zenletix.SpikemarkCore.Periodic

Namespace SpikemarkActions
    Public Interface IActionableProperty
        ReadOnly Property PathName As String
        ReadOnly Property BackingPropertyInfo As PropertyInfo
        ReadOnly Property ExposeToActionAttribute As ExposeToActionAttribute
        ReadOnly Property ParentPropertyType() As Type

        Function GetSetMethod() As Action(Of Object, Object)
    End Interface
End Namespace
