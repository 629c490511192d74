' Hosts a two-column grid with a model area and a preset list, and acts as its own data context so
' that XAML bindings reach Show, CueCommands, StagehandSource and StagehandSelectionManager
' through change notifications. On load the model column gets a weight of 700 against the rest of
' the width. Double-clicking the splitter collapses the model column and a second double-click
' restores it. Clicking a preset makes it the show's current selection and loads it for the go
' button.
Imports System.ComponentModel
Imports System.Runtime.CompilerServices
Imports System.Windows.Controls.Primitives
Imports ZENLETIX.DataStructures
Imports Zenletix.SpikemarkCore
Imports Zenletix.SpikemarkWPF.Commands.CueCommands
Imports Zenletix.SpikemarkWPF.ViewModels
Imports Zenletix.SpikemarkWPF.ViewModels.Stagehands

Namespace Controls

Public Class PresetsControl
    Implements INotifyPropertyChanged

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    ''' <summary>
    ''' When the name is omitted, CallerMemberName supplies the calling member's name; the setters
    ''' here pass their names explicitly.
    ''' </summary>
    Protected Overridable Sub NotifyPropertyChanged(<CallerMemberName()> Optional ByVal propertyName As String = "")
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub

    Private Const MODEL_COLUMN_INITIAL_WIDTH As Integer = 700
    Public Sub New()
        ' This call is required by the designer.
        InitializeComponent()
        ' Add any initialization after the InitializeComponent() call.
        Me.DataContext = Me
    End Sub
    ''' <summary>
    ''' Holds the model column's pixel width from just before a collapse; it starts at 700, so a
    ''' restore with no earlier collapse uses that width.
    ''' </summary>
    Private _modelColumnLastWidth As Integer = MODEL_COLUMN_INITIAL_WIDTH

    Public Property Show() As Show
        Get
            Return _show
        End Get
        Set(ByVal value As Show)
            ' Assigning the same instance again raises no notification.
            If _show Is value Then Return
            _show = value
            Me.NotifyPropertyChanged("Show")
        End Set
    End Property
    Private _show As Show

    Public Property CueCommands() As Commands.CueCommands.CueCommands
        Get
            Return _cueCommands
        End Get
        Set(ByVal value As Commands.CueCommands.CueCommands)
            If _cueCommands Is value Then Return
            _cueCommands = value
            Me.NotifyPropertyChanged("CueCommands")
        End Set
    End Property
    Private _cueCommands As Commands.CueCommands.CueCommands

    Public Property StagehandSource() As UniqueObservableList(Of StagehandVM)
        Get
            Return _stagehandSource
        End Get
        Set(ByVal value As UniqueObservableList(Of StagehandVM))
            ' Unlike the other setters, this one notifies even when the same list is assigned
            ' again, so bindings re-read it.
            _stagehandSource = value
            Me.NotifyPropertyChanged("StagehandSource")
        End Set
    End Property
    Private _stagehandSource As UniqueObservableList(Of StagehandVM)

    Public Property StagehandSelectionManager() As IStagehandSelectionManager
        Get
            Return _stagehandSelectionManager
        End Get
        Set(ByVal value As IStagehandSelectionManager)
            If _stagehandSelectionManager Is value Then Return
            _stagehandSelectionManager = value
            Me.NotifyPropertyChanged("StagehandSelectionManager")
        End Set
    End Property
    Private _stagehandSelectionManager As IStagehandSelectionManager


    ''' <summary>
    ''' The pixel widths become star weights over the same total. Example: with model 500 and preset
    ''' 300, collapse saves 500 and sets 0* and 800*. A restore at total 800 gives 500* and 300*. If
    ''' the total has shrunk to 400, it gives 400* and 0*.
    ''' </summary>
    Private Sub MainPresetVerticalSplitter_MouseDoubleClick(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs)
        Dim total As Double = (Me.ModelColumn.ActualWidth + Me.PresetColumn.ActualWidth)
        If Me.ModelColumn.ActualWidth > 0 Then
            _modelColumnLastWidth = CInt(Me.ModelColumn.ActualWidth)
            Me.ModelColumn.Width = New GridLength(0, GridUnitType.Star)
            Me.PresetColumn.Width = New GridLength(total, GridUnitType.Star)
        Else
            Me.ModelColumn.Width = New GridLength(System.Math.Min(_modelColumnLastWidth, total), GridUnitType.Star)
            Me.PresetColumn.Width = New GridLength(System.Math.Max(total - _modelColumnLastWidth, 0), GridUnitType.Star)
        End If
    End Sub

    Private Sub OnPresetClick(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        ' The clicked element's DataContext is read late-bound and converted to a Preset.
        Dim clickedPreset As Preset = sender.DataContext
        If clickedPreset IsNot Nothing Then
            ' The selection is set first, so the go-button load acts on the clicked preset.
            Me.Show.SelectionManager.SetCurrentSelection(clickedPreset)
            Me.Show.SelectionManager.LoadCurrentForGoButton()
        End If
    End Sub

    Private Sub OnControlLoaded(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles Me.Loaded
        Dim total As Double = (Me.ModelColumn.ActualWidth + Me.PresetColumn.ActualWidth)
        ' Narrower than 700, the even split from XAML is kept, so the preset weight is never negative.
        If total < MODEL_COLUMN_INITIAL_WIDTH Then Return
        ' Example: a total of 1200 gives the model 700* and the presets 500*.
        Me.ModelColumn.Width = New GridLength(MODEL_COLUMN_INITIAL_WIDTH, GridUnitType.Star)
        Me.PresetColumn.Width = New GridLength(total - MODEL_COLUMN_INITIAL_WIDTH, GridUnitType.Star)
    End Sub

End Class

End Namespace
