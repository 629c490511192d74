Imports Zenletix.SpikemarkCore.ShowControlOutput

Namespace UDPShowControl

    ''' <summary>
    ''' Sends one Fx's packed input/output state as a text message each update, filling a Watchout
    ''' pattern.
    ''' </summary>
    Public Class FxWatchoutOutput
        Inherits BaseStagehandCommunicationOutput
        Implements IWatchoutOutput
        Implements IUDPOutput

        Dim _lastUpdateMS As Integer
        Dim _updateRateMS As Integer
        Dim _fx As Fx

        ''' <summary>
        ''' The argument is stored in an Fx field, so it must be an Fx; the conversion happens at
        ''' run time.
        ''' </summary>
        Sub New(fx As Stagehand)
            _fx = fx
            _outputName = _fx.Name
            OutputPattern = WatchoutValues.OUTPUT_STRING_PATTERN

            ' Stays registered until UnregisterFromUpdates removes all observers.
            AddObserver(_fx, "FxState", AddressOf ProcessFxStateChange)
        End Sub

        Public Overrides ReadOnly Property Stagehand As Stagehand
            Get
                Return _fx
            End Get
        End Property

        Dim _outputPattern As String
        ''' <summary>
        ''' Pattern for elements to replace in the output
        ''' {name}, {position}, {transition} are the available elements to replace.
        ''' </summary>
        Public Property OutputPattern As String Implements IUDPOutput.OutputPattern
            Get
                Return _outputPattern
            End Get
            Set(value As String)
                ' Change notification fires only when the pattern actually differs.
                If value <> _outputPattern Then
                    _outputPattern = value
                    NotifyPropertyChanged("OutputPattern")
                End If
            End Set
        End Property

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

        ''' <summary>
        ''' After this, _fx is Nothing, so Update exits early and a second call does nothing.
        ''' </summary>
        Public Overrides Sub UnregisterFromUpdates()
            If _fx IsNot Nothing Then
                RemoveAllObservers()
                _fx = Nothing
            End If
        End Sub

        Public Overrides Sub Update(tickMS As Integer)
            ' Don't do things if we aren't connected, don't have an fx to report on, or we aren't active
            If ShowControlConnection Is Nothing OrElse _fx Is Nothing OrElse Not IsActive Then Exit Sub

            'WatchoutPosition is read/write variable in all the Watchout master Stagehands
            ' In Fxs, it is additionally a synthetic property
            Dim watchoutPosition As Integer

            ' Inputs go above the low four bits and Outputs are added into them. For example,
            ' Inputs 3 and Outputs 5 give 3 << 4 = 48, plus 5 = 53.
            watchoutPosition = _fx.Inputs
            watchoutPosition = watchoutPosition << 4
            watchoutPosition += _fx.Outputs
            ' Elapsed ms since the previous Update. _lastUpdateMS starts at 0, so the first value
            ' is the tick itself. For example, ticks 1000 then 1040 give 40.
            _updateRateMS = tickMS - _lastUpdateMS
            _lastUpdateMS = tickMS

            Dim output As String
            output = OutputPattern

            ' Tokens absent from the pattern are simply skipped. Unknown tokens stay in the text
            ' as written.
            output = output.Replace("{name}", OutputName)
            output = output.Replace("{position}", watchoutPosition)
            output = output.Replace("{transition}", _updateRateMS)
            output = output.Replace("{nl}", vbNewLine)

            SendOutputMessage(output)
        End Sub

        Private Sub ProcessFxStateChange()
            ' If we aren't doing something each update cycle and this code should send a message,
            ' then put somethng here.
            Debug.WriteLine("FX State change " & OutputName)
        End Sub

    End Class


End Namespace
