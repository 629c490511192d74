' Stage holds three dimensions, each with a default. Each raises a change notice and sets IsDirty
' only when a new value counts as different.
Namespace Global.Zenletix.SpikemarkCore


Public Class Stage
    Inherits PersistableComponent

    Private _stageWidth As Double = 55

    Public Property StageWidth As Double
        Get
            Return _stageWidth
        End Get
        Set(value As Double)
            ' This is an exact comparison, so any difference, however small, notifies and marks
            ' the stage dirty.
            If value <> _stageWidth Then
                _stageWidth = value
                MyBase.NotifyPropertyChanged("StageWidth")
                Me.IsDirty = True
            End If
        End Set
    End Property
    Private _stageHeight As Double = 0.5
    Public Property StageHeight As Double
        Get
            Return _stageHeight
        End Get
        Set(value As Double)
            If value <> _stageHeight Then
                _stageHeight = value
                MyBase.NotifyPropertyChanged("StageHeight")
                Me.IsDirty = True
            End If
        End Set
    End Property
    Private _stageDepth As Double = 35
    Public Property StageDepth As Double
        Get
            Return _stageDepth
        End Get
        Set(value As Double)
            ' Depth uses a 0.01 tolerance instead. From 35, setting 35.005 is ignored, while 35.02
            ' is stored, notified and flagged dirty.
            If Not (System.Math.Abs(value - _stageDepth) < 0.01) Then
                _stageDepth = value
                MyBase.NotifyPropertyChanged("StageDepth")
                Me.IsDirty = True
            End If
        End Set
    End Property


End Class
End Namespace
