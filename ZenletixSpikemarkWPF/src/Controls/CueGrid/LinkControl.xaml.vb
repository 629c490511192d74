' Grid cell that displays an existing cue link and lets the user remove it after confirmation. The
' link is shown through the cntLink content host and keyed to its child cue's row. Size changes
' are passed to the shared CueGridLogic, and an IsExpanded dependency property defaulting to True
' backs the cell's expansion state.
Imports System.Windows.Controls
Imports Zenletix.SpikemarkCore
Imports Zenletix.SpikemarkCore.CueLinks
Imports System.Windows

Namespace Controls.CueGrid
    Partial Public Class LinkControl
        Implements IGridCell


        ''' <summary>
        ''' Registered under the name IsExpanded with a default of True, and the IsExpanded property
        ''' below is its wrapper.
        ''' </summary>
        Public Shared IsCollapsedProperty As DependencyProperty = _
            DependencyProperty.Register("IsExpanded", _
                                        GetType(Boolean), _
                                        GetType(LinkControl), _
                                        New PropertyMetadata(True)
                                        )


        Private _link As BaseCueLink
        Private _logic As CueGridLogic

        Public Sub New(ByVal link As BaseCueLink, ByVal logic As CueGridLogic)
            MyBase.New()

            ' This call is required by the designer.
            InitializeComponent()

            ' Add any initialization after the InitializeComponent() call.
            _logic = logic
            ' Going through Data stores the link and sets cntLink's content in one place. A
            ' Nothing link leaves both unset, because it equals the field's initial value.
            Data = link

        End Sub
        Private Sub btnRemoveLink_Click(sender As Object, e As System.Windows.RoutedEventArgs)
            If MessageBox.Show("Do you want to remove the link for Cue#" & _link.ChildCue.ID & "?", _
                               "Remove Link", _
                               MessageBoxButton.YesNo, _
                               MessageBoxImage.Question, _
                               MessageBoxResult.Yes, _
                               MessageBoxOptions.None) = Windows.MessageBoxResult.Yes Then

                ' Only a Yes answer removes the link, and only from the show's link collection.
                Show.Instance.Links.Remove(_link)


            End If
        End Sub




        Public ReadOnly Property ColumnHeaderObject As Object Implements IGridCell.ColumnHeaderObject
            Get
                Return Nothing
            End Get
        End Property

        Public Property Data As Object Implements IGridCell.Data
            Get
                Return _link
            End Get
            Set(value As Object)
                ' Reassigning the same link is skipped, so the content host is only reset when the
                ' link actually changes.
                If value IsNot _link Then
                    _link = value
                    cntLink.Content = _link

                End If

            End Set
        End Property

        Public ReadOnly Property Presenter As System.Windows.FrameworkElement Implements IGridCell.Presenter
            Get
                Return Me
            End Get
        End Property

        Public ReadOnly Property RowHeaderObject As Object Implements IGridCell.RowHeaderObject
            Get
                Return _link.ChildCue
            End Get
        End Property

        Public Property IsExpanded As Boolean Implements IGridCell.IsExpanded
            Get
                Return GetValue(IsCollapsedProperty)
            End Get
            Set(value As Boolean)
                SetValue(IsCollapsedProperty, value)
            End Set
        End Property

        Private Sub LinkControl_GotKeyboardFocus(sender As Object, e As System.Windows.Input.KeyboardFocusChangedEventArgs) Handles Me.GotKeyboardFocus
            ' Keyboard focus events bubble up from inner elements, so focusing any TextBox inside
            ' the cell selects all of its text.
            If TypeOf e.OriginalSource Is TextBox Then
                DirectCast(e.OriginalSource, TextBox).SelectAll()
            End If
        End Sub

        Private Sub LinkControl_SizeChanged(sender As Object, e As System.Windows.SizeChangedEventArgs) Handles Me.SizeChanged
            ' Every size change of the cell is reported to the shared grid logic, with this cell
            ' as the argument.
            _logic.ForceCellResize(Me)
        End Sub
    End Class
End Namespace
