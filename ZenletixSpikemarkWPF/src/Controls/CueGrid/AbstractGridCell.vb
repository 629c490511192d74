' Contracts for two kinds of cue grid piece: a cell keyed by a row header object and a column
' header object, and a connector shape from a parent row header to a child row header between two
' points. Each exposes a data object and the WPF element that draws it.
Option Strict On
Option Explicit On

Imports System.Windows
Imports System.Windows.Shapes
Imports Zenletix.SpikemarkCore
Imports Zenletix.SpikemarkWPF.ViewModels.Stagehands

Namespace Controls.CueGrid
Public Interface IRowConnector

    ReadOnly Property ParentRowHeaderObject As Object
    ReadOnly Property ChildRowHeaderObject As Object
    Property Data As Object
    Property StartPoint As Point
    Property EndPoint As Point
    ReadOnly Property Presenter As Shape

End Interface

Public Interface IGridCell

    ReadOnly Property RowHeaderObject As Object
    ReadOnly Property ColumnHeaderObject As Object
    Property Data As Object
    ReadOnly Property Presenter As FrameworkElement
    Property IsExpanded As Boolean

End Interface


End Namespace
