' Holds the canvas for a trajectory graph: two axis lines built from a TrajectoryGraphModel, plus
' trajectories added later. The constructor creates the canvas and model, builds the axes from the
' model's axis points and puts them on the canvas. Any model property change reassigns the axis
' points. AddTrajectory places each trajectory's elements on the canvas, and ReDraw asks every
' stored trajectory to redraw itself.
Imports System.Collections.Generic
Imports System.Windows.Controls
Imports Zenletix.SpikemarkWPF.TrajectoryGraph.GraphParts
Imports Zenletix.SpikemarkWPF.ViewModels
Namespace TrajectoryGraph
	Public Class TrajectoryGraphControlVM
		Inherits BaseViewModel

		Private _trajectories As List(Of TrajectoryLine)
		Private _TJGraphCanvas As Canvas
		Private _graphWidth As Double = 230
		Private _graphHeight As Double = 150
		Private _trajectoryGraphModel As TrajectoryGraphModel
		Private _XAxis As GraphLine
		Private _YAxis As GraphLine
		Public Sub New()
			MyBase.New(False)

			TJGraphCanvas = New Canvas()

			' Field initializers have already run, so the model receives width 230 and height 150
			' here.
			TrajectoryGraphModel = New TrajectoryGraphModel(0, 0, 0, 0, 0, 0, GraphWidth, GraphHeight, -1, 0)

			' The model's change handler writes to XAxis and YAxis, so the model must not raise
			' PropertyChanged before these two lines run.
			XAxis = New GraphLine(TrajectoryGraphModel.XAxisPoints)
			YAxis = New GraphLine(TrajectoryGraphModel.YAxisPoints)

			_trajectories = New List(Of TrajectoryLine)

			BuildGraph()
		End Sub

		Public Property TJGraphCanvas As Canvas
			Get
				Return _TJGraphCanvas
			End Get
			Set(value As Canvas)
				_TJGraphCanvas = value
			End Set
		End Property

		Public Property GraphWidth As Double
			Get
				Return _graphWidth
			End Get
			Set(value As Double)
				_graphWidth = value
				' Width is pushed to the model and every trajectory is redrawn before listeners
				' are notified.
				TrajectoryGraphModel.GraphWidth = value
				ReDraw()
				NotifyPropertyChanged()
			End Set
		End Property

		Public Property GraphHeight As Double
			Get
				Return _graphHeight
			End Get
			Set(value As Double)
				' Unlike GraphWidth, this only stores the value and notifies; neither the model
				' nor the trajectories are updated here.
				_graphHeight = value
				NotifyPropertyChanged()
			End Set
		End Property

		Public Property TrajectoryGraphModel As TrajectoryGraphModel
			Get
				Return _trajectoryGraphModel
			End Get
			Set(value As TrajectoryGraphModel)
				' Detaching from the old model stops its events from rewriting the axes. The new
				' value is passed straight to AddHandler, so it must not be Nothing.
				If _trajectoryGraphModel IsNot Nothing Then RemoveHandler _trajectoryGraphModel.PropertyChanged, AddressOf HandleTrajectoryGraphModelPropertyChanged
				_trajectoryGraphModel = value
				AddHandler _trajectoryGraphModel.PropertyChanged, AddressOf HandleTrajectoryGraphModelPropertyChanged
				NotifyPropertyChanged()
			End Set
		End Property

		''' <summary>
		''' Runs for any property name and reassigns both axis point sets, so the bound axis
		''' polylines redraw; stored trajectories are not redrawn here.
		''' </summary>
		Private Sub HandleTrajectoryGraphModelPropertyChanged(sender As Object, e As System.ComponentModel.PropertyChangedEventArgs)
			XAxis.LinePoints = TrajectoryGraphModel.XAxisPoints
			YAxis.LinePoints = TrajectoryGraphModel.YAxisPoints
		End Sub

		Public Sub AddTrajectory(tjGraphModel As TrajectoryGraphModel, showRampLines As Boolean, showSpeedLines As Boolean, showDimensions As Boolean)

			Dim trajectory As New TrajectoryLine(tjGraphModel, showRampLines, showSpeedLines, showDimensions)
			_trajectories.Add(trajectory)

			' Each element a trajectory exposes is added to the canvas once, here, when the
			' trajectory is added.
			For Each setting In trajectory.Children
				TJGraphCanvas.Children.Add(setting)
			Next

			' Redraws every stored trajectory, not only the new one.
			ReDraw()
		End Sub

		Public Property XAxis As GraphLine
			Get
				Return _XAxis
			End Get
			Set(value As GraphLine)
				_XAxis = value
			End Set
		End Property

		Public Property YAxis As GraphLine
			Get
				Return _YAxis
			End Get
			Set(value As GraphLine)
				_YAxis = value
			End Set
		End Property

		Public Sub ReDraw()
			For Each tj In _trajectories
				tj.ReDraw()
			Next
		End Sub

		Private Sub BuildGraph()

			' The axes are added first, so at equal ZIndex every trajectory added later paints
			' over them.
			TJGraphCanvas.Children.Add(XAxis.Line)
			TJGraphCanvas.Children.Add(YAxis.Line)

		End Sub
	End Class
End Namespace
