' Maps list items from a master list to a target list and back.
Namespace Controls

    Public Interface IListItemConverter

        Function Convert(masterListItem As Object) As Object
        Function ConvertBack(targetListItem As Object) As Object

    End Interface

End Namespace
