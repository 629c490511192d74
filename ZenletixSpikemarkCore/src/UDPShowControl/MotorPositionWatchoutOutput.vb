' Formats motor state for Watchout by reusing the UDP motor output and adding a {transition}
' token. The constructor replaces the base default pattern with the Watchout pattern, and
' IncludeTransitionRate switches between the two Watchout patterns, so the formatting code never
' checks the flag. Each Update builds the base string, which also records the milliseconds since
' the previous tick, then fills {transition} with that interval.
Namespace UDPShowControl
    Public Class MotorPositionWatchoutOutput
        Inherits MotorPositionUDPOutput
        Implements IWatchoutOutput

        Sub New(motor As Stagehand)
            MyBase.New(motor)

            OutputPattern = WatchoutValues.OUTPUT_STRING_PATTERN
        End Sub

        Dim _includeTransitionRate As Boolean
        Public Property IncludeTransitionRate As Boolean Implements IWatchoutOutput.IncludeTransitionRate
            Get
                Return _includeTransitionRate
            End Get

            Set(value As Boolean)
                If value <> _includeTransitionRate Then
                    _includeTransitionRate = value
                    NotifyPropertyChanged("IncludeTransitionRate")

                    ' By setting OutputPattern, we keep the update functions very simple and ignorant of the wierd rules for IWatchoutOutput
                    If Not _includeTransitionRate Then
                        OutputPattern = WatchoutValues.OUTPUT_STRING_PATTERN
                    End If

                    If _includeTransitionRate Then
                        OutputPattern = WatchoutValues.OUTPUT_STRING_WITH_TRANSITION_PATTERN
                    End If
                End If
            End Set
        End Property

        Public Overrides Sub Update(tickMs As Integer)
            If ShowControlConnection Is Nothing OrElse _motor Is Nothing OrElse Not IsActive Then
                Exit Sub
            End If
            SendOutputMessage(GenerateOutputString(tickMs))
        End Sub

        Protected Overrides Function GenerateOutputString(tickMs As Integer) As String
            ' The base call must run first because it sets _updateRateMS from this tick; for
            ' example, ticks 1000 then 1040 give a {transition} of 40.
            Return MyBase.GenerateOutputString(tickMs).
                        Replace("{transition}", _updateRateMS)
        End Function
    End Class
End Namespace
