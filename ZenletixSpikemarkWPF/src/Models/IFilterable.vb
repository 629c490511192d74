' Filters a collection of T by tags, by filters and by optional search text.
Imports Zenletix.SpikemarkWPF.Models
Imports Zenletix.SpikemarkCore

Namespace Models


    Public Interface IFilterable(Of T)

        Sub FilterBy(tags As IEnumerable(Of Tag(Of T)), filters As IEnumerable(Of Filter(Of T)), Optional searchText As String = "")

    End Interface

End Namespace
