Imports System.Windows.Media
Imports Zenletix.SpikemarkCore.Persistence.V2.Models

Namespace Controls.Model_Parts.Base_Classes

    ''' <summary>
    ''' Base of the motor models of a preset view: the wagon stands where the preset sequence leaves
    ''' the motor (FinalMove) instead of following the motor's live position.
    ''' </summary>
    Public MustInherit Class StationaryMotorModelBase : Inherits MotorVMModelGroupBase

        ''' <summary>
        ''' Fill of the wagon standing at the sequence's final position.
        ''' </summary>
        Protected Shared STATIC_BRUSH As Brush = New SolidColorBrush(Colors.LightSteelBlue)

        ''' <summary>
        ''' The motor's last move in PresetSequence; RebindPreviewMove sets it and binds the wagon to it.
        ''' </summary>
        Public Property FinalMove As OldMovement

        Protected MustOverride Sub RebindPreviewMove()

    End Class
End Namespace
