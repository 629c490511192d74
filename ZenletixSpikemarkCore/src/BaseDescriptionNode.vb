' Tree node for the description panel that holds a name, text contents, a parent link and an
' observable list of children, and raises PropertyChanged only when a setter receives a different
' value, so bound views refresh. Parent and Children are set independently; nothing here links a
' child back to its parent, so callers must set both sides.
Imports System.ComponentModel
Imports System.Collections.ObjectModel

''' <summary>
''' Holds information about a node in the description panel
''' Used to build a tree of topics in the UI logic
''' </summary>
''' <remarks></remarks>
Public Class BaseDescriptionNode
    Implements IDescriptionNode

    Protected _name As String
    Protected _contents As String = ""
    Protected _parent As IDescriptionNode        'The parent node.  Left blank if the node is the root
    Protected _children As New ObservableCollection(Of IDescriptionNode)    'The child nodes.

    Public Property Name() As String Implements IDescriptionNode.Name
        Get
            Return _name
        End Get
        Set(ByVal value As String)
            ' IsNot compares string references, not text, so an equal string held in a different
            ' instance still counts as a change and raises the event.
            If _name IsNot value Then
                _name = value
                NotifyPropertyChanged("Name")
            End If
        End Set
    End Property

    Public Property Contents() As String Implements IDescriptionNode.Contents
        Get
            Return _contents
        End Get
        Set(ByVal value As String)
            ' VB string comparison treats Nothing and "" as equal, so setting Nothing while
            ' contents is "" changes nothing and raises no event.
            If _contents <> value Then
                _contents = value
                NotifyPropertyChanged("Contents")
            End If
        End Set
    End Property

    Public Property Parent() As IDescriptionNode Implements IDescriptionNode.Parent
        Get
            Return _parent
        End Get
        Set(ByVal value As IDescriptionNode)
            If value IsNot _parent Then
                _parent = value
                NotifyPropertyChanged("Parent")
            End If
        End Set
    End Property

    Public Property Children() As ObservableCollection(Of IDescriptionNode) Implements IDescriptionNode.Children
        Get
            Return _children
        End Get
        Set(ByVal value As ObservableCollection(Of IDescriptionNode))
            ' Swapping in a new collection leaves existing CollectionChanged subscribers attached
            ' to the old one; the "Children" notification lets bindings re-read the property.
            If value IsNot _children Then
                _children = value
                NotifyPropertyChanged("Children")
            End If
        End Set
    End Property

    ''' <summary>
    ''' With the default empty name, the event args tell WPF-style listeners that all properties may
    ''' have changed.
    ''' </summary>
    Public Sub NotifyPropertyChanged(Optional ByVal propertyName As String = "")
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub

    Public Event PropertyChanged(sender As Object, e As PropertyChangedEventArgs) Implements INotifyPropertyChanged.PropertyChanged
End Class
