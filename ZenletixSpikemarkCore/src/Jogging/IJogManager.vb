' Jogs a selected set of stagehands. It exposes the selection, grouped into groups and motors, and
' display strings for the jogged name, position, faults and increment. The jog itself runs through
' PrepJog, StartJog at a speed, ChangeJogSpeed, IncrementJogPosition and EndJog. Property change
' notifications let bound views refresh.
Imports System.ComponentModel

Namespace Jogging
    Public Interface IJogManager
        Inherits INotifyPropertyChanged

        <Obsolete("Mutable SelectedStagehands is a bad idea and will be removed in the future. Use a constructor to pass in the selection set.")>
        Property SelectedStagehands As IList(Of Stagehand)

        ReadOnly Property IsAnythingSelected As Boolean

        ''' <summary>
        ''' The selection this manager jogs, sorted into groups and motors.
        ''' </summary>
        ReadOnly Property Stagehands As IdentityStagehandList

        ReadOnly Property JoggingName As String

        ReadOnly Property JoggingPosition As String

        ReadOnly Property JoggingFaults As String

        ReadOnly Property IncrementAmount As String

        ReadOnly Property IsJogging As Boolean

        ReadOnly Property JoggingPositions As List(Of Position)

        Sub PrepJog()

        Sub StartJog(ByVal startSpeed As Integer)

        Function ChangeJogSpeed(ByVal newSpeed As Integer) As Integer

        ''' <summary>
        ''' When delayStartMS is omitted it defaults to 700.
        ''' </summary>
        Sub IncrementJogPosition(ByVal increment As Double, Optional ByVal delayStartMS As Integer = 700)

        Sub EndJog()

    End Interface
End Namespace
