''' <summary>
''' Places each spike along X by turning its Value, together with the motor position's MinReverse
''' and Units, into an offset through one shared converter; the base controller rebuilds these
''' offsets when either of those motor properties changes.
''' </summary>
Public Class LinearAxisSpikeController
    Inherits SpikeController
    Private Shared PositionToOffsetConverter As New Converters.MotorPositionToOffsetConverter
    Public Sub New(spikes As ObjectModel.ObservableCollection(Of ViewModels.Movements.SpikeVM), sceneryDims As Media3D.Size3D, motorPosition As SpikemarkCore.Position)
        MyBase.New(spikes, sceneryDims, motorPosition)
    End Sub
    Protected Overrides Function CreateSpikeTransform(spike As ViewModels.Movements.SpikeVM) As Media3D.Transform3D
        Dim retTransform As New Media3D.TranslateTransform3D()

        Dim Offset As Double = CDbl(PositionToOffsetConverter.Convert({spike.Value, _motorPosition.MinReverse, _motorPosition.Units}, Nothing, Nothing, Nothing))
        retTransform.OffsetX = Offset

        Return retTransform

    End Function
End Class
