' A modal dialog that builds a cue link from a parent cue the user picks to a given child cue,
' with the kind of link chosen by radio buttons. The constructor binds to the show singleton and
' disables link kinds whose stagehand is absent. On load the parent list holds every other cue. OK
' builds the link and exposes it through Link.
Imports Zenletix.SpikemarkCore
Imports Zenletix.SpikemarkCore.CueLinks
Public Class CueLinkDialog
    Private _link As BaseCueLink
    Sub New(ByVal childCue As Cue)

        ' This call is required by the designer.
        InitializeComponent()
        ' Add any initialization after the InitializeComponent() call.
        _childCue = childCue
        Me.DataContext = SpikemarkCore.Show.Instance
        txtChildCue.DataContext = _childCue
        ' A position link needs a motor and an input link uses FirstFx, so these choices are
        ' turned off when neither exists.
        If SpikemarkCore.Show.Instance.Stagehands.FirstMotor Is Nothing Then
            radPosition.IsEnabled = False
        End If
        If SpikemarkCore.Show.Instance.Stagehands.FirstFx Is Nothing Then
            radInput.IsEnabled = False
        End If
    End Sub
    ''' <summary>
    ''' Because this is declared Object, PreviousCue and the other calls on it are late-bound.
    ''' </summary>
    Private _childCue As Object
    Private cueList As List(Of Cue)

    Private Sub btnOk_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnOk.Click
        Try
            If (radPosition.IsChecked) Then
                ' The motor comes from the last motor movement in the parent's ordered goables;
                ' Last throws when there is none, and the Catch handles that.
                _link = New MotorPositionCueLink(cboParentCue.SelectedItem, _childCue, CType(cboParentCue.SelectedItem, Cue).GetOrderedListOfGoables(Of SpikemarkCore.Movements.MotorMovement)().Last().Motor)

            ElseIf (radTime.IsChecked) Then
                _link = New TimeCueLink(cboParentCue.SelectedItem, _childCue)
            ElseIf (radInput.IsChecked) Then
                _link = New InputCueLink(cboParentCue.SelectedItem, _childCue, SpikemarkCore.Show.Instance.Stagehands.FirstFx)
            Else
                _link = New CompletionCueLink(cboParentCue.SelectedItem, _childCue)
            End If
            Me.DialogResult = True
            Me.Close()
        Catch ex As Exception
            ' After an error the dialog stays open and DialogResult stays unset, so the user can
            ' choose again.
            ActivityLog.Instance.LogException(ex)
            MessageBox.Show("No motor movement found in the parent cue.", "Link Error", MessageBoxButton.OK, MessageBoxImage.Error, MessageBoxResult.OK, MessageBoxOptions.None)
        End Try


    End Sub

    ''' <summary>
    ''' This stays Nothing until OK builds a link without error.
    ''' </summary>
    Public ReadOnly Property Link() As BaseCueLink
        Get
            Return _link
        End Get
    End Property

    Private Sub CueLinkDialog_Loaded(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles Me.Loaded
        ' ToList makes a new list, so removing the child does not touch the show's cues, and a cue
        ' cannot become its own parent.
        cueList = SpikemarkCore.Show.Instance.Cues.ToList()
        cueList.Remove(_childCue)
        cboParentCue.ItemsSource = cueList
        cboParentCue.SelectedItem = _childCue.PreviousCue
        ' For the first cue the default is the last cue in sorted order. The count check
        ' avoids calling Last on an empty list.
        If _childCue.PreviousCue Is _childCue AndAlso cueList.Count > 0 Then
            cboParentCue.SelectedItem = cueList.Last
        End If
    End Sub

End Class
