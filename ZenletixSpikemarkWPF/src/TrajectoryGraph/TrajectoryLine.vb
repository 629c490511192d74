' Builds and maintains the WPF elements for one trajectory graph: it wraps each point collection
' of a TrajectoryGraphModel in a GraphLine, GraphPolygon or GraphLabel, styles them once in Build,
' and exposes their UI elements through Children. The constructor creates every part before the
' ShowRampLines, ShowSpeedLines and ShowDimensions setters run, because those setters recolor the
' parts directly. Optional features are hidden by painting them with Brushes.Transparent rather
' than removing them, so Children does not change after Build. When the model raises
' PropertyChanged for GraphPoints, ReDraw copies the model's current points, label text and
' margins onto the existing parts.
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Media
Imports Zenletix.SpikemarkWPF.TrajectoryGraph.GraphParts

Namespace TrajectoryGraph
Public Class TrajectoryLine
    ''' <summary>
    ''' Themed brushes are resolved once in the constructor and reused by the Show setters, Build
    ''' and ReDraw, so a later change to these resources is not reflected here.
    ''' </summary>
    Private _cursorLineBrush As SolidColorBrush
    Private _labelBrush As SolidColorBrush
    Private _labelBackgroundBrush As SolidColorBrush

    Public Sub New(trajGraphModel As TrajectoryGraphModel, showRampLines As Boolean, showSpeedLines As Boolean,
                   showDimensions As Boolean)
        ' Assigned through the property rather than the field so the PropertyChanged subscription
        ' is made at construction.
        Me.TrajectoryGraphModel = trajGraphModel

        ' If Application.Current is Nothing, the call throws NullReferenceException and red is
        ' used instead; this block catches only that exception type, unlike the two below.
        Try
            _cursorLineBrush = Application.Current.FindResource("GraphCursorLineBrush")
        Catch ex As NullReferenceException
            _cursorLineBrush = Brushes.Red
        End Try

        Try
            ' Any exception here falls back to black; the result is assigned to a SolidColorBrush
            ' field, so a resource of another type also throws and lands in this catch.
            _labelBrush = Application.Current.FindResource("PrimaryForegroundBrush")
        Catch ex As Exception
            _labelBrush = Brushes.Black
        End Try
        Try
            _labelBackgroundBrush = Application.Current.FindResource("CardContentBackgroundBrush")
        Catch ex As Exception
            _labelBackgroundBrush = Brushes.White
        End Try

        ' Created empty here and filled only by Build, so it must exist before Build runs.
        Children = New List(Of UIElement)

        ' Each part starts from the model's current point collection; ReDraw later replaces these
        ' through LinePoints.
        TrapezoidalLine = New GraphLine(Me.TrajectoryGraphModel.GraphPoints)
        MaxSpeedLine = New GraphLine(Me.TrajectoryGraphModel.GraphSpeedLinePoints)
        TargetSpeedLine = New GraphLine(Me.TrajectoryGraphModel.GraphTargetSpeedLinePoints)
        AccelRampLine = New GraphLine(Me.TrajectoryGraphModel.GraphAccelRampLinePoints)
        DecelRampLine = New GraphLine(Me.TrajectoryGraphModel.GraphDecelRampLinePoints)
        AccelDimXCursor = New GraphLine(Me.TrajectoryGraphModel.AccelDimensionXCursorLinePoints)
        AccelDimLine = New GraphLine(Me.TrajectoryGraphModel.AccelDimensionLinePoints)
        AccelDimLeftArrow = New GraphLine(Me.TrajectoryGraphModel.AccelDimensionLeftArrow)
        AccelDimRightArrow = New GraphLine(Me.TrajectoryGraphModel.AccelDimensionRightArrow)
        DecelDimXCursor = New GraphLine(Me.TrajectoryGraphModel.DecelDimensionXCursorLinePoints)
        DecelDimLine = New GraphLine(Me.TrajectoryGraphModel.DecelDimensionLinePoints)
        DecelDimLeftArrow = New GraphLine(Me.TrajectoryGraphModel.DecelDimensionLeftArrow)
        DecelDimRightArrow = New GraphLine(Me.TrajectoryGraphModel.DecelDimensionRightArrow)

        SLZAbortRectangle = New GraphPolygon(Me.TrajectoryGraphModel.SLZAbortPoints)
        ' Speed labels pass True and the time and abort text labels pass False; the meaning of
        ' that flag lies in GraphLabel.
        SLZAbortLabel = New GraphLabel(False)
        SLZAbortSpeedLabel = New GraphLabel(True)
        SLZAbortSpeedXCursor = New GraphLine(Me.TrajectoryGraphModel.SLZAbortSpeedXCursor)
        SLZAbortSpeedYCursor = New GraphLine(Me.TrajectoryGraphModel.SLZAbortSpeedYCursor)

        MaxSpeedLabel = New GraphLabel(True)
        TopSpeedLabel = New GraphLabel(True)
        AccelRampTimeEndLabel = New GraphLabel(False)
        AccelRampTimeLabel = New GraphLabel(False)
        DecelRampTimeLabel = New GraphLabel(False)
        DecelRampTimeStartLabel = New GraphLabel(False)
        TotalTimeLabel = New GraphLabel(False)

        ' These setters recolor parts created above, so they must run after every part exists;
        ' Build sets no Color on any of the parts they control.
        Me.ShowRampLines = showRampLines
        Me.ShowSpeedLines = showSpeedLines
        Me.ShowDimensions = showDimensions

        ' Build is called only here; a second call would append duplicate elements to Children.
        Build()
    End Sub

    Private _trajectoryGraphModel As TrajectoryGraphModel

    Public Property TrajectoryGraphModel As TrajectoryGraphModel
        Get
            Return Me._trajectoryGraphModel
        End Get
        Set(ByVal value As TrajectoryGraphModel)
            ' Detach from the previous model first so its changes no longer redraw this line; on
            ' the first assignment the field is Nothing and this step is skipped.
            If (Me._trajectoryGraphModel IsNot Nothing) Then
                RemoveHandler Me._trajectoryGraphModel.PropertyChanged, AddressOf Me.HandleTrajectoryGraphModelPropertyChanged
            End If

            Me._trajectoryGraphModel = value
            ' value must not be Nothing, since AddHandler is applied to it. Replacing the model
            ' does not call ReDraw, so parts keep the old model's points until the new model
            ' raises GraphPoints or ReDraw is called.
            AddHandler Me._trajectoryGraphModel.PropertyChanged, AddressOf Me.HandleTrajectoryGraphModelPropertyChanged
        End Set
    End Property

    ''' <summary>
    ''' Every UI element added by Build, in the order added; neither the Show flags nor ReDraw add
    ''' or remove entries.
    ''' </summary>
    Public Property Children As List(Of UIElement)

    ''' <summary>
    ''' Main profile line; its color is set from SpeedUnitsBackgroundBrush in Build and no other
    ''' member changes it.
    ''' </summary>
    Public Property TrapezoidalLine As GraphLine
    Public Property MaxSpeedLine As GraphLine
    Public Property TargetSpeedLine As GraphLine

    Public Property AccelRampLine As GraphLine
    Public Property DecelRampLine As GraphLine

    Public Property AccelDimXCursor As GraphLine
    Public Property AccelDimLine As GraphLine
    Public Property AccelDimLeftArrow As GraphLine
    Public Property AccelDimRightArrow As GraphLine

    Public Property DecelDimXCursor As GraphLine
    Public Property DecelDimLine As GraphLine
    Public Property DecelDimLeftArrow As GraphLine
    Public Property DecelDimRightArrow As GraphLine

    ''' <summary>
    ''' Drawn only when the model reports DoesSLZAbort; otherwise all the SLZ parts below are
    ''' painted transparent.
    ''' </summary>
    Public Property SLZAbortRectangle As GraphPolygon
    Public Property SLZAbortLabel As GraphLabel
    Public Property SLZAbortSpeedLabel As GraphLabel
    Public Property SLZAbortSpeedXCursor As GraphLine
    Public Property SLZAbortSpeedYCursor As GraphLine

    Public Property MaxSpeedLabel As GraphLabel
    Public Property TopSpeedLabel As GraphLabel
    Public Property AccelRampTimeEndLabel As GraphLabel
    Public Property AccelRampTimeLabel As GraphLabel
    Public Property DecelRampTimeLabel As GraphLabel
    Public Property DecelRampTimeStartLabel As GraphLabel
    Public Property TotalTimeLabel As GraphLabel

    Private _showRampLines As Boolean

    ''' <summary>
    ''' Shows or hides the ramp lines and the absolute time labels (accel ramp end, decel start,
    ''' total time) by swapping brushes; the elements remain in Children either way.
    ''' </summary>
    Public Property ShowRampLines As Boolean
        Get
            Return _showRampLines
        End Get
        Set(value As Boolean)
            _showRampLines = value
            ' True restores the brushes resolved in the constructor, not any color set on these
            ' parts elsewhere.
            If _showRampLines Then
                AccelRampLine.Color = Me._cursorLineBrush
                DecelRampLine.Color = Me._cursorLineBrush
                AccelRampTimeEndLabel.Color = Me._labelBrush
                DecelRampTimeStartLabel.Color = Me._labelBrush
                TotalTimeLabel.Color = Me._labelBrush
            Else
                AccelRampLine.Color = Brushes.Transparent
                DecelRampLine.Color = Brushes.Transparent
                AccelRampTimeEndLabel.Color = Brushes.Transparent
                DecelRampTimeStartLabel.Color = Brushes.Transparent
                TotalTimeLabel.Color = Brushes.Transparent
            End If
        End Set
    End Property

    Private _showSpeedLines As Boolean

    ''' <summary>
    ''' Covers both speed reference lines and their two labels; hiding paints them transparent while
    ''' ReDraw keeps updating their points and text.
    ''' </summary>
    Public Property ShowSpeedLines As Boolean
        Get
            Return _showSpeedLines
        End Get
        Set(value As Boolean)
            _showSpeedLines = value
            If _showSpeedLines Then
                MaxSpeedLine.Color = Me._cursorLineBrush
                TargetSpeedLine.Color = Me._cursorLineBrush
                TopSpeedLabel.Color = Me._labelBrush
                MaxSpeedLabel.Color = Me._labelBrush
            Else
                MaxSpeedLine.Color = Brushes.Transparent
                TargetSpeedLine.Color = Brushes.Transparent
                TopSpeedLabel.Color = Brushes.Transparent
                MaxSpeedLabel.Color = Brushes.Transparent
            End If
        End Set
    End Property

    Private _showDimensions As Boolean

    ''' <summary>
    ''' Covers both dimension groups plus the two ramp duration labels; arrows get both Color and
    ''' FillColor so their outline and fill disappear together.
    ''' </summary>
    Public Property ShowDimensions As Boolean
        Get
            Return _showDimensions
        End Get
        Set(value As Boolean)
            _showDimensions = value
            If _showDimensions Then
                AccelDimXCursor.Color = Me._cursorLineBrush
                AccelDimLine.Color = Me._cursorLineBrush
                AccelDimLeftArrow.Color = Me._cursorLineBrush
                AccelDimRightArrow.Color = Me._cursorLineBrush

                DecelDimXCursor.Color = Me._cursorLineBrush
                DecelDimLine.Color = Me._cursorLineBrush
                DecelDimLeftArrow.Color = Me._cursorLineBrush
                DecelDimRightArrow.Color = Me._cursorLineBrush
                AccelDimRightArrow.FillColor = Me._cursorLineBrush
                AccelDimLeftArrow.FillColor = Me._cursorLineBrush
                DecelDimRightArrow.FillColor = Me._cursorLineBrush
                DecelDimLeftArrow.FillColor = Me._cursorLineBrush
                AccelRampTimeLabel.Color = Me._labelBrush
                DecelRampTimeLabel.Color = Me._labelBrush
            Else
                AccelDimXCursor.Color = Brushes.Transparent
                AccelDimLine.Color = Brushes.Transparent
                AccelDimLeftArrow.Color = Brushes.Transparent
                AccelDimRightArrow.Color = Brushes.Transparent

                DecelDimXCursor.Color = Brushes.Transparent
                DecelDimLine.Color = Brushes.Transparent
                DecelDimLeftArrow.Color = Brushes.Transparent
                DecelDimRightArrow.Color = Brushes.Transparent
                AccelDimRightArrow.FillColor = Brushes.Transparent
                AccelDimLeftArrow.FillColor = Brushes.Transparent
                DecelDimRightArrow.FillColor = Brushes.Transparent
                DecelDimLeftArrow.FillColor = Brushes.Transparent
                AccelRampTimeLabel.Color = Brushes.Transparent
                DecelRampTimeLabel.Color = Brushes.Transparent
            End If
        End Set
    End Property

    ''' <summary>
    ''' Refreshes every part from the model's current values without rebuilding Children. It
    ''' reapplies the SLZ abort styling but leaves the colors chosen by the Show flags alone, so
    ''' hidden parts stay hidden after a redraw.
    ''' </summary>
    Public Sub ReDraw()
        ' DoesSLZAbort is re-read on each redraw, so the abort overlay appears or disappears as
        ' the model changes.
        If TrajectoryGraphModel.DoesSLZAbort Then
            SLZAbortRectangle.Color = Brushes.Red
            SLZAbortRectangle.MakeHatched(Brushes.Red)
            SLZAbortLabel.Color = Me._labelBrush
            SLZAbortLabel.BackgroundColor = Me._labelBackgroundBrush
            ' Unlike Build, the speed label also gets a background here, and the Else branch
            ' clears both its text and background colors.
            SLZAbortSpeedLabel.Color = Me._labelBrush
            SLZAbortSpeedLabel.BackgroundColor = Me._labelBackgroundBrush
            SLZAbortSpeedXCursor.Color = Me._cursorLineBrush
            SLZAbortSpeedYCursor.Color = Me._cursorLineBrush
        Else
            ' Both stroke and fill of the rectangle are made transparent so no part of the
            ' hatching remains visible.
            SLZAbortRectangle.Color = Brushes.Transparent
            SLZAbortRectangle.FillColor = Brushes.Transparent
            SLZAbortLabel.Color = Brushes.Transparent
            SLZAbortLabel.BackgroundColor = Brushes.Transparent
            SLZAbortSpeedLabel.Color = Brushes.Transparent
            SLZAbortSpeedLabel.BackgroundColor = Brushes.Transparent
            SLZAbortSpeedXCursor.Color = Brushes.Transparent
            SLZAbortSpeedYCursor.Color = Brushes.Transparent
        End If
        TrapezoidalLine.LinePoints = TrajectoryGraphModel.GraphPoints
        MaxSpeedLine.LinePoints = TrajectoryGraphModel.GraphSpeedLinePoints
        TargetSpeedLine.LinePoints = TrajectoryGraphModel.GraphTargetSpeedLinePoints
        AccelRampLine.LinePoints = TrajectoryGraphModel.GraphAccelRampLinePoints
        DecelRampLine.LinePoints = TrajectoryGraphModel.GraphDecelRampLinePoints
        AccelDimXCursor.LinePoints = TrajectoryGraphModel.AccelDimensionXCursorLinePoints
        AccelDimLine.LinePoints = TrajectoryGraphModel.AccelDimensionLinePoints
        AccelDimLeftArrow.LinePoints = TrajectoryGraphModel.AccelDimensionLeftArrow
        AccelDimRightArrow.LinePoints = TrajectoryGraphModel.AccelDimensionRightArrow
        DecelDimXCursor.LinePoints = TrajectoryGraphModel.DecelDimensionXCursorLinePoints
        DecelDimLine.LinePoints = TrajectoryGraphModel.DecelDimensionLinePoints
        DecelDimLeftArrow.LinePoints = TrajectoryGraphModel.DecelDimensionLeftArrow
        DecelDimRightArrow.LinePoints = TrajectoryGraphModel.DecelDimensionRightArrow
        ' The abort rectangle's points are replaced even while it is hidden, so they are current
        ' if DoesSLZAbort later becomes true.
        SLZAbortRectangle.LinePoints = TrajectoryGraphModel.SLZAbortPoints
        SLZAbortLabel.Label = TrajectoryGraphModel.SLZAbortLabel
        SLZAbortLabel.Margin = New Thickness(TrajectoryGraphModel.SLZAbortTextTranslation,
                                             TrajectoryGraphModel.SLZAbortTextTopTranslation, 0, 0)
        ' The abort speed label's text and margin are assigned only here, never in Build, so it
        ' shows nothing until the first redraw.
        SLZAbortSpeedLabel.Label = TrajectoryGraphModel.SLZAbortSpeedLabel
        ' Only the top offset follows the model; the left offset stays 0.
        SLZAbortSpeedLabel.Margin = New Thickness(0, TrajectoryGraphModel.SLZAbortSpeedTextTopTranslation, 0, 0)
        SLZAbortSpeedXCursor.LinePoints = TrajectoryGraphModel.SLZAbortSpeedXCursor
        SLZAbortSpeedYCursor.LinePoints = TrajectoryGraphModel.SLZAbortSpeedYCursor
        MaxSpeedLabel.Label = TrajectoryGraphModel.DisplayMaxSpeed
        TopSpeedLabel.Label = TrajectoryGraphModel.DisplayTopSpeed
        AccelRampTimeEndLabel.Label = TrajectoryGraphModel.DisplayAccelRampTime
        ' The same DisplayAccelRampTime text feeds two labels: the ramp end time under
        ' ShowRampLines and the ramp duration under ShowDimensions.
        AccelRampTimeLabel.Label = TrajectoryGraphModel.DisplayAccelRampTime
        DecelRampTimeLabel.Label = TrajectoryGraphModel.DisplayDecelRampTime
        DecelRampTimeStartLabel.Label = TrajectoryGraphModel.DisplayStartDecelRampTime
        TotalTimeLabel.Label = TrajectoryGraphModel.DisplayTotalTime

        ' TopSpeedLabel is the only part whose Visibility the model drives; every other part is
        ' hidden by brush alone.
        TopSpeedLabel.Visibility = TrajectoryGraphModel.ShouldDisplaySpeed
        TopSpeedLabel.Margin = New Thickness(0, TrajectoryGraphModel.TopSpeedTextTranslation, 0, 0)
        ' The left offset is a fixed 10, while the top uses DimensionTextTopTranslation, the same
        ' value DecelRampTimeLabel uses, so both duration labels get the same top offset.
        AccelRampTimeLabel.Margin = New Thickness(10, TrajectoryGraphModel.DimensionTextTopTranslation, 0, 0)
        AccelRampTimeEndLabel.Margin = New Thickness(TrajectoryGraphModel.AccelRampTextTranslation,
                                                     TrajectoryGraphModel.AbsoluteTimeTextTopTranslation, 0, 0)
        DecelRampTimeLabel.Margin = New Thickness(TrajectoryGraphModel.DecelRampTextTranslation,
                                                  TrajectoryGraphModel.DimensionTextTopTranslation, 0, 0)
        DecelRampTimeStartLabel.Margin = New Thickness(TrajectoryGraphModel.DecelStartTimeTextTranslation,
                                                       TrajectoryGraphModel.AbsoluteTimeTextTopTranslation, 0, 0)
        TotalTimeLabel.Margin = New Thickness(TrajectoryGraphModel.TotalTimeTextTranslation,
                                              TrajectoryGraphModel.TotalTimeTextTopTranslation, 0, 0)
    End Sub

    ''' <summary>
    ''' Applies the one-time styling (trapezoid color, dotted lines), fills labels and margins from
    ''' the model, and appends every part's element to Children.
    ''' </summary>
    Private Sub Build()
        ' CornflowerBlue is used when the lookup throws NullReferenceException, as it does when
        ' Application.Current is Nothing.
        Dim speedUnitsBackground As SolidColorBrush = Brushes.CornflowerBlue
        Try
            speedUnitsBackground = CType(Application.Current.FindResource("SpeedUnitsBackgroundBrush"), SolidColorBrush)
        Catch ex As NullReferenceException
            speedUnitsBackground = Brushes.CornflowerBlue
        End Try
        ' Set graph line style elements
        TrapezoidalLine.Color = speedUnitsBackground
        ' Same abort styling as in ReDraw, except that SLZAbortSpeedLabel gets no background here.
        If TrajectoryGraphModel.DoesSLZAbort Then
            SLZAbortRectangle.Color = Brushes.Red
            SLZAbortRectangle.MakeHatched(Brushes.Red)
            SLZAbortLabel.Color = Me._labelBrush
            SLZAbortLabel.BackgroundColor = Me._labelBackgroundBrush
            SLZAbortSpeedLabel.Color = Me._labelBrush
            SLZAbortSpeedXCursor.Color = Me._cursorLineBrush
            SLZAbortSpeedYCursor.Color = Me._cursorLineBrush
        Else
            SLZAbortRectangle.Color = Brushes.Transparent
            SLZAbortRectangle.FillColor = Brushes.Transparent
            SLZAbortLabel.Color = Brushes.Transparent
            SLZAbortLabel.BackgroundColor = Brushes.Transparent
            SLZAbortSpeedXCursor.Color = Brushes.Transparent
            SLZAbortSpeedYCursor.Color = Brushes.Transparent
        End If

        ' Dotted styling is applied only here; ReDraw changes points, colors, text and margins but
        ' never line style.
        MaxSpeedLine.MakeDotted()
        TargetSpeedLine.MakeDotted()
        AccelRampLine.MakeDotted()
        DecelRampLine.MakeDotted()
        SLZAbortSpeedXCursor.MakeDotted()
        SLZAbortSpeedYCursor.MakeDotted()
        AccelDimXCursor.MakeDotted()
        DecelDimXCursor.MakeDotted()

        ' The labels were constructed without text, so they get it here; ReDraw repeats these
        ' assignments on each GraphPoints change.
        MaxSpeedLabel.Label = TrajectoryGraphModel.DisplayMaxSpeed
        TopSpeedLabel.Label = TrajectoryGraphModel.DisplayTopSpeed
        AccelRampTimeEndLabel.Label = TrajectoryGraphModel.DisplayAccelRampTime
        AccelRampTimeLabel.Label = TrajectoryGraphModel.DisplayAccelRampTime
        DecelRampTimeLabel.Label = TrajectoryGraphModel.DisplayDecelRampTime
        DecelRampTimeStartLabel.Label = TrajectoryGraphModel.DisplayStartDecelRampTime
        TotalTimeLabel.Label = TrajectoryGraphModel.DisplayTotalTime

        SLZAbortLabel.Label = TrajectoryGraphModel.SLZAbortLabel
        SLZAbortLabel.Margin = New Thickness(TrajectoryGraphModel.SLZAbortTextTranslation,
                                             TrajectoryGraphModel.SLZAbortTextTopTranslation, 0, 0)

        TopSpeedLabel.Visibility = TrajectoryGraphModel.ShouldDisplaySpeed
        TopSpeedLabel.Margin = New Thickness(0, TrajectoryGraphModel.TopSpeedTextTranslation, 0, 0)
        AccelRampTimeLabel.Margin = New Thickness(10, TrajectoryGraphModel.DimensionTextTopTranslation, 0, 0)
        AccelRampTimeEndLabel.Margin = New Thickness(TrajectoryGraphModel.AccelRampTextTranslation,
                                                     TrajectoryGraphModel.AbsoluteTimeTextTopTranslation, 0, 0)
        DecelRampTimeLabel.Margin = New Thickness(TrajectoryGraphModel.DecelRampTextTranslation,
                                                  TrajectoryGraphModel.DimensionTextTopTranslation, 0, 0)
        DecelRampTimeStartLabel.Margin = New Thickness(TrajectoryGraphModel.DecelStartTimeTextTranslation,
                                                       TrajectoryGraphModel.AbsoluteTimeTextTopTranslation, 0, 0)
        TotalTimeLabel.Margin = New Thickness(TrajectoryGraphModel.TotalTimeTextTranslation,
                                              TrajectoryGraphModel.AbsoluteTimeTextTopTranslation, 0, 0)

        ' Create children
        Children.Add(TrapezoidalLine.Line)

        ' Entries are appended in a fixed order: the trapezoid first, then speed lines, ramp
        ' lines, dimension parts, labels and finally the abort parts.
        Children.Add(MaxSpeedLine.Line)
        Children.Add(TargetSpeedLine.Line)

        Children.Add(AccelRampLine.Line)
        Children.Add(DecelRampLine.Line)

        Children.Add(AccelDimXCursor.Line)
        Children.Add(AccelDimLine.Line)
        Children.Add(AccelDimLeftArrow.Line)
        Children.Add(AccelDimRightArrow.Line)
        Children.Add(DecelDimXCursor.Line)
        Children.Add(DecelDimLine.Line)
        Children.Add(DecelDimLeftArrow.Line)
        Children.Add(DecelDimRightArrow.Line)

        ' Labels contribute their LabelElement, while lines and the polygon contribute their Line.
        Children.Add(MaxSpeedLabel.LabelElement)
        Children.Add(TopSpeedLabel.LabelElement)
        Children.Add(AccelRampTimeEndLabel.LabelElement)
        Children.Add(AccelRampTimeLabel.LabelElement)
        Children.Add(DecelRampTimeLabel.LabelElement)
        Children.Add(DecelRampTimeStartLabel.LabelElement)
        Children.Add(TotalTimeLabel.LabelElement)

        ' The abort parts are added even when DoesSLZAbort is false; they stay transparent until a
        ' redraw finds an abort.
        Children.Add(SLZAbortRectangle.Line)
        Children.Add(SLZAbortLabel.LabelElement)
        Children.Add(SLZAbortSpeedLabel.LabelElement)
        Children.Add(SLZAbortSpeedXCursor.Line)
        Children.Add(SLZAbortSpeedYCursor.Line)
    End Sub

    ''' <summary>
    ''' Only an exact, case-sensitive match on GraphPoints triggers ReDraw; other property names,
    ''' including an empty or Nothing PropertyName, are ignored, so label text and margins refresh
    ''' only together with a GraphPoints notification.
    ''' </summary>
    Private Sub HandleTrajectoryGraphModelPropertyChanged(sender As Object, e As PropertyChangedEventArgs)
        If e.PropertyName = "GraphPoints" Then
            ReDraw()
        End If
    End Sub
End Class
End Namespace
