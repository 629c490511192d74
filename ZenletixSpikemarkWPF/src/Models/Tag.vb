' A generic tag holding a unique list of items of type T, on top of TagBase's name, colour and Id.
' Equality goes by Id alone, so two tags with identical name and colour are still different, and a
' renamed tag still equals itself.
Imports ZENLETIX.DataStructures
Imports System.Runtime.CompilerServices
Imports Zenletix.SpikemarkWPF.ViewModels

Namespace Models

    Public Class Tag(Of T)
        Inherits TagBase

        Public Sub New(Optional name As String = "My Tag", Optional colour As String = TagBase.DEFAULT_COLOR)
            Me.Name = name
            Me.Color = colour

            TaggedItems = New UniqueObservableList(Of T)
        End Sub

        Public Property TaggedItems As UniqueObservableList(Of T)

        Public Overrides Function Equals(obj As Object) As Boolean
            Dim tag As Tag(Of T) = TryCast(obj, Tag(Of T))
            If tag Is Nothing Then Return False

            Return Me = tag
        End Function

        ''' <summary>
        ''' Nothing on either side gives False, even when both are Nothing. Because &lt;&gt; negates
        ''' this, tag &lt;&gt; Nothing is True.
        ''' </summary>
        Public Shared Operator =(left As Tag(Of T), right As Tag(Of T))
            If left Is Nothing Then Return False
            If right Is Nothing Then Return False
            Return left.Id = right.Id
        End Operator

        Public Shared Operator <>(left As Tag(Of T), right As Tag(Of T))

            Return Not left = right
        End Operator
    End Class
End Namespace
