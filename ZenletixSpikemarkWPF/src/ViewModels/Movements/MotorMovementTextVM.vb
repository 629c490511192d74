' Produces the words and colour that describe which way a motor movement goes, for display. The
' constructor decides once whether the move is forward by comparing the target Position.Value with
' the movement's previous position, and caches the motor's axis type. Direction, Verb and
' DirectionColor each pick a forward or reverse variant, and each variant is a private property
' that switches on the axis type, falling back to generic words and a grey brush for any other
' axis. Nothing is recomputed later, so a new instance is needed after the movement's position or
' motor changes.
Imports System.Windows.Media
Imports Zenletix.SpikemarkCore
Imports Zenletix.SpikemarkCore.Movements

Namespace ViewModels.Movements
Public Class MotorMovementTextVM

   ''' <summary>
   ''' Shared brushes are created once and reused by every instance; each is parsed from an ARGB hex
   ''' string whose leading FF makes it fully opaque.
   ''' </summary>
   Public Shared ReadOnly DefaultDirectionColor As SolidColorBrush = New SolidColorBrush(CType(ColorConverter.ConvertFromString("#FFABABAB"), Color))
   Public Shared ReadOnly TrackingFwdColor As SolidColorBrush = New SolidColorBrush(CType(ColorConverter.ConvertFromString("#FFFFA95E"), Color))
   Public Shared ReadOnly TrackingRevColor As SolidColorBrush = New SolidColorBrush(CType(ColorConverter.ConvertFromString("#FFFFD2AB"), Color))
   Public Shared ReadOnly FlyingFwdColor As SolidColorBrush = New SolidColorBrush(CType(ColorConverter.ConvertFromString("#FFADD5F7"), Color))
   Public Shared ReadOnly FlyingRevColor As SolidColorBrush = New SolidColorBrush(CType(ColorConverter.ConvertFromString("#FFA0D68A"), Color))
   ''' <summary>
   ''' Lifting reuses the same two colours as flying, so hoist and lift moves look alike and differ
   ''' only in their words.
   ''' </summary>
   Public Shared ReadOnly LiftingFwdColor As SolidColorBrush = New SolidColorBrush(CType(ColorConverter.ConvertFromString("#FFADD5F7"), Color))
   Public Shared ReadOnly LiftingRevColor As SolidColorBrush = New SolidColorBrush(CType(ColorConverter.ConvertFromString("#FFA0D68A"), Color))
   Public Shared ReadOnly RotatingFwdColor As SolidColorBrush = New SolidColorBrush(CType(ColorConverter.ConvertFromString("#FFC08AD6"), Color))
   Public Shared ReadOnly RotatingRevColor As SolidColorBrush = New SolidColorBrush(CType(ColorConverter.ConvertFromString("#FFFFABF1"), Color))

   Private _BackingMovement As Movement
   Public ReadOnly Property BackingMovement As Movement
      Get
         Return _BackingMovement
      End Get
   End Property

   Public ReadOnly Property Direction As String
      Get
         Return If(IsForward, ForwardPreposition, ReversePreposition)
      End Get
   End Property

   Public ReadOnly Property Verb As String
      Get
         Return If(IsForward, ForwardVerb, ReverseVerb)
      End Get
   End Property

   Public ReadOnly Property DirectionColor As SolidColorBrush
      Get
         Return If(IsForward, ForwardBrush, ReverseBrush)
      End Get
   End Property

   Private _IsForward As Boolean
   Private ReadOnly Property IsForward As Boolean
      Get
         Return _IsForward
      End Get
   End Property

   Private _AxisType As AxisTypes
   Private ReadOnly Property AxisType As AxisTypes
      Get
         Return _AxisType
      End Get
   End Property


   Public Sub New(movement As MotorMovement)
      _BackingMovement = movement
      Dim prevPos = movement.GetPreviousPosition()

      ' Strictly greater than, so a target equal to the previous position counts as reverse:
      ' previous 10 and target 10 on a hoist gives "IN" and "flies".
      _IsForward = movement.Position.Value > prevPos
      ' Cached here, so a later change to the motor's axis type does not change this object's text
      ' or colours.
      _AxisType = movement.Motor.AxisType
   End Sub

   ''' <summary>
   ''' For example, a lift moving from 2 to 5 is forward and reads "UP" with the verb "lifts".
   ''' </summary>
   Private ReadOnly Property ForwardPreposition As String
      Get
         Select Case AxisType
            Case AxisTypes.DeckWinch
               Return "ONSTAGE"
            Case AxisTypes.Hoist
               Return "OUT"
            Case AxisTypes.Lift
               Return "UP"
            Case AxisTypes.Rotator
               Return "CW"
            Case Else
               Return "FWD"
         End Select
      End Get
   End Property
   Private ReadOnly Property ReversePreposition As String
      Get
         Select Case AxisType
            Case AxisTypes.DeckWinch
               Return "OFFSTAGE"
            Case AxisTypes.Hoist
               Return "IN"
            Case AxisTypes.Lift
               Return "DOWN"
            Case AxisTypes.Rotator
               Return "CCW"
            Case Else
               Return "REV"
         End Select
      End Get
   End Property

   ''' <summary>
   ''' Axis types not listed share the default grey for both directions, so for them only the text
   ''' shows direction.
   ''' </summary>
   Private ReadOnly Property ForwardBrush As SolidColorBrush
      Get
         Select Case AxisType
            Case AxisTypes.DeckWinch
               Return TrackingFwdColor
            Case AxisTypes.Hoist
               Return FlyingFwdColor
            Case AxisTypes.Lift
               Return LiftingFwdColor
            Case AxisTypes.Rotator
               Return RotatingFwdColor
            Case Else
               Return DefaultDirectionColor
         End Select
      End Get
   End Property

   Private ReadOnly Property ReverseBrush As SolidColorBrush
      Get
         Select Case AxisType
            Case AxisTypes.DeckWinch
               Return TrackingRevColor
            Case AxisTypes.Hoist
               Return FlyingRevColor
            Case AxisTypes.Lift
               Return LiftingRevColor
            Case AxisTypes.Rotator
               Return RotatingRevColor
            Case Else
               Return DefaultDirectionColor
         End Select
      End Get
   End Property

   ''' <summary>
   ''' Forward and reverse verbs differ only for a lift ("lifts" and "lowers"); every other axis
   ''' uses one verb and relies on Direction for the sense of travel.
   ''' </summary>
   Private ReadOnly Property ForwardVerb As String
      Get
         Select Case AxisType
            Case AxisTypes.DeckWinch
               Return "tracks"
            Case AxisTypes.Hoist
               Return "flies"
            Case AxisTypes.Lift
               Return "lifts"
            Case AxisTypes.Rotator
               Return "rotates"
            Case Else
               Return "moves"
         End Select
      End Get
   End Property

   ''' <summary>
   ''' A lift moving from 5 down to 2 is reverse and reads "lowers" with "DOWN".
   ''' </summary>
   Private ReadOnly Property ReverseVerb As String
      Get
         Select Case AxisType
            Case AxisTypes.DeckWinch
               Return "tracks"
            Case AxisTypes.Hoist
               Return "flies"
            Case AxisTypes.Lift
               Return "lowers"
            Case AxisTypes.Rotator
               Return "rotates"
            Case Else
               Return "moves"
         End Select
      End Get
   End Property

End Class
End Namespace
