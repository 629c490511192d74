Imports System.Windows
Imports System.Windows.Controls

Imports System.Windows.Media.Media3D
Imports Petzold.Media3D

Imports System.Windows.Ink

Imports System.Collections.Immutable
Imports SpikemarkCore
Imports Zenletix.Pdm
Partial Public Class StageModelControlNew



End Class
