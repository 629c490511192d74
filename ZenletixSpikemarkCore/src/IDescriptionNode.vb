' Tree of named text entries: each node has a parent link and an observable collection of
' children, and raises property-change notifications.
Imports System.Collections.ObjectModel

Public Interface IDescriptionNode
    Inherits ComponentModel.INotifyPropertyChanged

    Property Name As String
    Property Contents As String
    Property Parent As IDescriptionNode
    Property Children As ObservableCollection(Of IDescriptionNode)

End Interface
