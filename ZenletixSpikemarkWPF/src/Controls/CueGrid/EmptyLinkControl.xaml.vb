' Grid cell shown for a cue that has no link. Its button opens CueLinkDialog for that cue and adds
' the resulting link to the show. It reports the cue as its row key and nothing as its column key
' or data, so it sits on the cue's row without carrying any link.
Imports System.Windows
Imports System.Windows.Controls
Imports Zenletix.SpikemarkCore

Namespace Controls.CueGrid
    Partial Public Class EmptyLinkControl
        Implements IGridCell

        Private _childCue As Cue
        Private _logic As CueGridLogic

        Public Sub New(ByVal childCue As Cue, ByVal logic As CueGridLogic)
            MyBase.New()

            ' This call is required by the designer.
            InitializeComponent()

            ' Add any initialization after the InitializeComponent() call.
            _logic = logic
            _childCue = childCue
        End Sub

        Private Sub Button1_Click(sender As Object, e As System.Windows.RoutedEventArgs)
            Dim dlg As New CueLinkDialog(_childCue)
            Dim pt As Windows.Point = Button1.PointToScreen(New Windows.Point(0, 0))

            Dim src As PresentationSource
            src = PresentationSource.FromVisual(Me)
            ' PointToScreen gives device pixels while window positions use 96-per-inch units, so
            ' the point is scaled back. At 150% scaling M11 is 1.5 and dpiX is 144, so a screen X
            ' of 300 becomes 200.
            Dim dpiX As Double = 96 * src.CompositionTarget.TransformToDevice.M11
            Dim dpiY As Double = 96 * src.CompositionTarget.TransformToDevice.M22

            dlg.Left = pt.X * 96 / dpiX
            dlg.Top = pt.Y * 96 / dpiY
            ' The dialog is lifted by 80% of its height so it opens mostly above the button, and
            ' it is clamped to the top of the screen.
            dlg.Top = dlg.Top - dlg.Height * 0.8

            If dlg.Top < 0 Then
                dlg.Top = 0
            End If

            ' ShowDialog returns a nullable Boolean, and only an explicit True adds the link. Any
            ' error from adding it is reported in a message box rather than thrown.
            If dlg.ShowDialog Then
                Try
                    Show.Instance.Links.Add(dlg.Link)
                Catch ex As Exception
                    MessageBox.Show("Error adding link: " & ex.ToString)
                End Try

            End If


        End Sub

        Public ReadOnly Property ColumnHeaderObject As Object Implements IGridCell.ColumnHeaderObject
            Get
                Return Nothing
            End Get
        End Property

        Public Property Data As Object Implements IGridCell.Data
            Get
                Return Nothing
            End Get
            Set(value As Object)
            End Set
        End Property

        Public ReadOnly Property Presenter As System.Windows.FrameworkElement Implements IGridCell.Presenter
            Get
                Return Me
            End Get
        End Property

        ''' <summary>
        ''' The child cue is the key the row panels use to find this cell's row center.
        ''' </summary>
        Public ReadOnly Property RowHeaderObject As Object Implements IGridCell.RowHeaderObject
            Get
                Return _childCue

            End Get
        End Property

        Public Property IsExpanded As Boolean Implements IGridCell.IsExpanded
            Get
                Return True
            End Get
            Set(value As Boolean)
            End Set
        End Property
    End Class
End Namespace
