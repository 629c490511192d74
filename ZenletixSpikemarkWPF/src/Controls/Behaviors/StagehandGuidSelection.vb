' Keeps ToggleButtons in step with the IsSelected flag of stagehand view models. Each toggle
' carries a stagehand Guid in its Tag and gets a StagehandVM list through the attached
' StagehandProvider property. When that list changes, the stagehand whose ID matches is looked up
' in the old list for RemoveTheHandler and in the new list for AddTheHandler. The shared _dict
' maps stagehands to toggles, and IsSelected change notifications push the flag into the mapped
' toggle's IsChecked.
Imports System.Windows
Imports System.ComponentModel
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports Zenletix.SpikemarkWPF.ViewModels.Stagehands
Imports Zenletix.SpikemarkWPF.Controls.Behaviors

Namespace Controls.Behaviors
Partial Public Class StagehandGuidSelection
    Public Shared ReadOnly StagehandProviderProperty As _
        DependencyProperty = DependencyProperty.RegisterAttached( _
            "StagehandProvider", GetType(IList(Of StagehandVM)), GetType(StagehandGuidSelection), _
            New PropertyMetadata(Nothing, AddressOf OnSourceStagehandsChanged))
   
    Public Shared Function GetStagehandProvider(ByVal f As FrameworkElement) As IList(Of StagehandVM)
        Return CType(f.GetValue(StagehandProviderProperty), IList(Of StagehandVM))
    End Function

    Public Shared Sub SetStagehandProvider(ByVal f As FrameworkElement, ByVal value As IList(Of StagehandVM))
        f.SetValue(StagehandProviderProperty, value)
    End Sub


    ''' <summary>
    ''' This is shared by every toggle in the process and keyed by view model, so it holds at most
    ''' one toggle per StagehandVM.
    ''' </summary>
    Private Shared _dict As Dictionary(Of StagehandVM, ToggleButton) = New Dictionary(Of StagehandVM, ToggleButton)

    Private Shared Sub OnSourceStagehandsChanged(ByVal d As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
        Dim RelevantGuid As Guid
        Dim Toggle = TryCast(d, ToggleButton)
        If Toggle IsNot Nothing Then
            RelevantGuid = Toggle.Tag
            ' A toggle without a usable Guid is disabled and is not mapped by this call.
            If RelevantGuid = Guid.Empty Then
                Toggle.SetCurrentValue(UIElement.IsEnabledProperty, False)
                Return
            End If

            If e.OldValue IsNot Nothing Then
                ' ID is read late-bound on each item, and the first item whose ID equals the Tag
                ' wins.
                Dim oldVM = CType(CType(e.OldValue, IEnumerable).Cast(Of Object)().FirstOrDefault(Function(hand As Object) CType(hand.ID, Guid) = RelevantGuid), StagehandVM)
                If oldVM IsNot Nothing Then
                    RemoveTheHandler(oldVM)
                End If
            End If

            Dim provider = d.GetValue(StagehandProviderProperty)
            If provider IsNot Nothing Then
                Dim shVM = CType(CType(provider, IEnumerable).Cast(Of Object)().FirstOrDefault(Function(hand As Object) CType(hand.ID, Guid) = RelevantGuid), StagehandVM)
                If shVM IsNot Nothing Then
                    If e.NewValue IsNot Nothing Then
                        AddTheHandler(shVM, Toggle)
                    End If
                End If
            End If
        End If
    End Sub

    Private Shared Sub HandleStagehandPropertyChanged(sender As Object, e As PropertyChangedEventArgs)
        If e.PropertyName = "IsSelected" Then
            DoIsChecked(DirectCast(sender, StagehandVM))
        End If
    End Sub

    Private Shared Sub DoIsChecked(stagehand As StagehandVM)
        If _dict.Keys.Contains(stagehand) Then
            ' SetCurrentValue mirrors IsSelected into IsChecked while keeping any binding on
            ' IsChecked.
            _dict(stagehand).SetCurrentValue(ToggleButton.IsCheckedProperty, stagehand.IsSelected)
        End If
    End Sub

End Class
End Namespace
