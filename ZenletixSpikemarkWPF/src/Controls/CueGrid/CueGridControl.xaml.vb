' Hosts the cue grid by creating one CueGridLogic and sharing it among four panels placed in the
' CueGrid element, so all panels reflect the same logic state. While the control is loaded it
' follows the show's property changes. Grid settings are saved and loaded through the logic, and
' the menu and button handlers either forward to the logic or open the Showstopper3 settings
' dialog.
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports Zenletix.SpikemarkCore.Core
Imports Zenletix.SpikemarkCore
Imports System.Windows.Threading
Imports System.Windows.Forms.Integration
Imports Zenletix.SpikemarkWPF.ViewModels

Namespace Controls.CueGrid

Public Class CueGridControl
    Implements ISettings
#Region "Class Variables"
    Private _cueGridLogic As CueGridLogic
#End Region

#Region "Public Methods"
    Public Sub New(selectionManager As IStagehandSelectionManager)

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        _cueGridLogic = New CueGridLogic(selectionManager)
        ' The panels lay out what the logic builds: the stagehand headers above the cells, the
        ' cue link connectors and cue headers to their left.
        Dim panels As Panel() = {New CueGridColumnHeaders(selectionManager) With {.LogicController = _cueGridLogic},
                                 New CueGridRowConnectors(selectionManager) With {.LogicController = _cueGridLogic},
                                 New CueGridRowHeaders(selectionManager) With {.LogicController = _cueGridLogic},
                                 New CueGridCells(selectionManager) With {.LogicController = _cueGridLogic}}
        ' Index 0, the column headers, goes to row 0, column 2. The rest go to row 1, columns 0 to
        ' 2, which places the cells at index 3 in column 2, directly under their headers.
        For i = 0 To panels.Length - 1
            Grid.SetRow(panels(i), If(i = 0, 0, 1))
            Grid.SetColumn(panels(i), If(i = 0, 2, i - 1))
            CueGrid.Children.Add(panels(i))
        Next
        ' The show is assigned only after the panels have subscribed, so any change notifications
        ' the logic raises from this assignment reach them.
        _cueGridLogic.Show = Show.Instance

    End Sub

#End Region

    ''' <summary>
    ''' The grid's logic, whose column order the stagehand display order editor changes.
    ''' </summary>
    Public ReadOnly Property LogicController As CueGridLogic
        Get
            Return _cueGridLogic
        End Get
    End Property

    Private Sub CueCellsScroller_ScrollChanged(sender As Object, e As ScrollChangedEventArgs)

    End Sub

    ''' <summary>
    ''' The menu commands act on all cells through the shared logic.
    ''' </summary>
    Private Sub mnuExpand_Click(sender As Object, e As RoutedEventArgs)
        _cueGridLogic.ExpandAllCells()
    End Sub

    Private Sub mnuCollapse_Click(sender As Object, e As RoutedEventArgs)
        _cueGridLogic.CollapseAllCells()
    End Sub

    Private Sub CueRowScroller_ScrollChanged(sender As Object, e As ScrollChangedEventArgs)

    End Sub
    Private Sub CueRowConnectorScroller_ScrollChanged(sender As Object, e As ScrollChangedEventArgs)

    End Sub
    Private Sub ScrollToCue(ByVal cue As Cue)


    End Sub
    Private Sub ShowChanged(sender As Object, e As PropertyChangedEventArgs)
        If e.PropertyName = "CurrentCue" Then
            ScrollToCue(CType(sender, Show).CueSelectionManager.CurrentCue)
        ElseIf e.PropertyName = "SelectedCue" Then

        End If
    End Sub

    Private Sub CueGridControl_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        ' Removing first keeps a repeated Loaded event from subscribing twice; removing a handler
        ' that is not attached does nothing.
        RemoveHandler CType(Show.Instance, BaseComponent).PropertyChanged, AddressOf ShowChanged
        AddHandler CType(Show.Instance, BaseComponent).PropertyChanged, AddressOf ShowChanged
    End Sub

    Private Sub CueGridControl_Unloaded(sender As Object, e As RoutedEventArgs) Handles Me.Unloaded
        ' Detaching on unload stops the shared show instance from calling into this control while
        ' it is out of the tree.
        RemoveHandler CType(Show.Instance, BaseComponent).PropertyChanged, AddressOf ShowChanged
    End Sub

#Region "ISettings Members"

    Public Sub Load(doc As XDocument) Implements ISettings.Load

        _cueGridLogic.Load(doc)

    End Sub

    ''' <summary>
    ''' Save wraps what the logic writes in a cueGridLogic element, while Load passes the whole
    ''' document to the logic unchanged.
    ''' </summary>
    Public Sub Save(writer As System.Xml.XmlWriter) Implements ISettings.Save

        writer.WriteStartElement("cueGridLogic")

        _cueGridLogic.Save(writer)

        writer.WriteEndElement()

    End Sub

#End Region


    Private Sub BtnShowstopper3_OnClick(sender As Object, e As RoutedEventArgs)
        ' ShowDialog blocks until the dialog is closed.
        Dim ssDialog As Showstopper3SettingsDialog = New Showstopper3SettingsDialog(Show.Instance.ShowstopperNet)
        ssDialog.ShowDialog()
    End Sub

    Public Delegate Sub BringIntoViewDelegate(targetRect As Rect)
    Public Delegate Sub NoParamDelegate()
    Public Delegate Sub ScrollToVerticalOffsetDelegate(vscroll As Double)
End Class
End Namespace
