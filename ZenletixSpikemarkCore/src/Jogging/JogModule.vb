' Turns jog button, paddle and position input into calls on the current jog manager, and swaps
' that manager when its provider offers a new one. A button press preps the manager and arms a
' flag so that the next paddle change starts the jog; releasing the button ends it. The manager is
' taken from the provider at construction and whenever the provider reports a "JogManager" change.
' It is never replaced in the middle of a jog: a pending swap waits until the manager's IsJogging
' turns false. Registered handlers are told after every swap.
Imports System.ComponentModel

Imports Zenletix.pb.Console_User_Interface.Console_Views.Jog_Views
Imports Zenletix.SpikemarkCore.ShowstopperNet
Imports ZENLETIX.Logging

Namespace Jogging
    Public Class JogModule
        Implements IJogModule

        Private _newJogButtonPress As Boolean
        Private _jogManager As IJogManager
        Private _jogManagerProvider As IJogManagerProvider
        Private _jogHandlers As New HashSet(Of IJogModule.IJogHandler)

        Public Sub New(Optional ByVal jogManagerProvider As IJogManagerProvider = Nothing)
            If jogManagerProvider Is Nothing Then
                ' With no provider passed in, a default provider is created, so there is always a
                ' provider to subscribe to.
                _jogManagerProvider = New EmptyJogManagerProvider()
            Else
                _jogManagerProvider = jogManagerProvider
            End If
            JogManager = _jogManagerProvider.JogManager
            AddHandler _jogManagerProvider.PropertyChanged, AddressOf HandleJogManagerChanged
        End Sub

        Protected Property JogManager As IJogManager
            Get
                Return _jogManager
            End Get
            Set(ByVal value As IJogManager)
                ' No replacement happens when the value is the same object or when the current
                ' manager is jogging; the end of that jog triggers the swap later.
                If value IsNot _jogManager AndAlso (_jogManager Is Nothing OrElse Not _jogManager.IsJogging) Then
                    If _jogManager IsNot Nothing Then
                        ' Unsubscribing the old manager keeps its later IsJogging events from
                        ' replacing the new one.
                        RemoveHandler _jogManager.PropertyChanged, AddressOf HandleJogManagerPropertyChanged
                    End If
                    _jogManager = value
                    If _jogManager IsNot Nothing Then
                        AddHandler _jogManager.PropertyChanged, AddressOf HandleJogManagerPropertyChanged
                    End If
                    For Each jogHandler In _jogHandlers
                        jogHandler.HandleJogManagerChange()
                    Next
                End If
            End Set
        End Property

        Public Property JogManagerProvider As IJogManagerProvider Implements IJogModule.JogManagerProvider
            Get
                Return _jogManagerProvider
            End Get
            Set(ByVal value As IJogManagerProvider)
                If value IsNot _jogManagerProvider Then
                    If _jogManagerProvider IsNot Nothing Then
                        RemoveHandler _jogManagerProvider.PropertyChanged, AddressOf HandleJogManagerChanged
                    End If
                    _jogManagerProvider = value
                    AddHandler _jogManagerProvider.PropertyChanged, AddressOf HandleJogManagerChanged
                    ' The JogManager setter still refuses the new provider's manager while a jog
                    ' is running.
                    JogManager = _jogManagerProvider.JogManager
                End If
            End Set
        End Property

        ReadOnly Property JogStatus As JogStatusInfo Implements IJogModule.JogStatus
            Get
                ' Built fresh on each read, so it reflects whichever manager is current at that
                ' moment.
                Return New JogStatusInfo(JogManager.JoggingName, JogManager.JoggingPosition, JogManager.JoggingFaults, JogManager.IsJogging)
            End Get
        End Property

        Public ReadOnly Property JogHandlers As HashSet(Of IJogModule.IJogHandler) Implements IJogModule.JogHandlers
            Get
                Return _jogHandlers
            End Get
        End Property

        Public Sub JogButtonDown() Implements IJogModule.JogButtonDown
            ' Set here and used by the first JogPaddleChange, which starts the jog at that paddle
            ' speed.
            _newJogButtonPress = True
            JogManager.PrepJog()
            ZENLETIX.Logging.ActivityLog.LogInfo(Me, "Jog button down.")
        End Sub

        Public Sub JogButtonUp() Implements IJogModule.JogButtonUp
            JogManager.EndJog()
            _newJogButtonPress = False
            ZENLETIX.Logging.ActivityLog.LogInfo(Me, "Jog button up.")
        End Sub

        Public Function JogPaddleChange(ByVal newSpeed As Integer) As Integer Implements IJogModule.JogPaddleChange
            ' Integer.MinValue tells the caller that nothing was selected.
            If Not JogManager.IsAnythingSelected Then Return Integer.MinValue

            If _newJogButtonPress Then
                ' StartJog restarts the throttle stopwatch. For managers derived from
                ' BaseJogManager, the ChangeJogSpeed call just after it therefore returns the last
                ' accepted speed until 250 ms have passed.
                JogManager.StartJog(newSpeed)
                _newJogButtonPress = False
            End If
            Return JogManager.ChangeJogSpeed(newSpeed)
        End Function

        Public Function JogPositionChange(ByVal position As Double) As String Implements IJogModule.JogPositionChange
            If Not JogManager.IsAnythingSelected Then Return Nothing
            ' Each call adds to the manager's offset with a 700 ms start delay, and the returned
            ' text is the running total, e.g. "1.5".
            JogManager.IncrementJogPosition(position, 700)
            Return JogManager.IncrementAmount
        End Function

        Public Function JogPositionChange(ByVal coursePosition As String, ByVal finePosition As String) As String Implements IJogModule.JogPositionChange
            Return Me.JogPositionChange(ParseSplitDouble(coursePosition, finePosition))
        End Function

        Private Sub HandleJogManagerChanged(ByVal sender As Object, ByVal e As PropertyChangedEventArgs)
            If (e.PropertyName = "JogManager") Then
                ' While a jog runs the swap is put off; HandleJogManagerPropertyChanged takes the
                ' provider's current manager once IsJogging turns false.
                If Not JogManager.IsJogging Then
                    JogManager = _jogManagerProvider.JogManager
                End If
            End If
        End Sub

        Private Sub HandleJogManagerPropertyChanged(ByVal sender As Object, ByVal e As PropertyChangedEventArgs)
            If (e.PropertyName = "IsJogging") Then
                If Not JogManager.IsJogging Then
                    JogManager = _jogManagerProvider.JogManager
                End If
            End If
        End Sub

        Public Sub AddJogHandler(ByVal handler As IJogModule.IJogHandler) Implements IJogModule.AddJogHandler
            _jogHandlers.Add(handler)
            ' The back-reference is set only when the handler does not already point to this
            ' module, and the HashSet ignores a second Add of the same handler.
            If handler.JogModule IsNot Me Then
                handler.JogModule = Me
            End If
        End Sub

        Public Sub RemoveJogHandler(ByVal handler As IJogModule.IJogHandler) Implements IJogModule.RemoveJogHandler
            _jogHandlers.Remove(handler)
            If handler.JogModule Is Me Then
                handler.JogModule = Nothing
            End If
        End Sub


        Private Function ParseSplitDouble(ByVal wholeValue As String, ByVal fractionValue As String) As Double

            wholeValue = wholeValue.Trim
            fractionValue = fractionValue.Trim
            ' Integer.Parse and Double.Parse throw on empty or non-numeric text.
            Dim wholeNumber As Integer = Integer.Parse(wholeValue)
            Dim fraction As Double = Double.Parse(fractionValue)
            ' The fine part counts as tenths: whole "3" with fine "5" gives 3.5.
            fraction = fraction / 10
            Dim concatOfMagnitudes As Double = Math.Abs(wholeNumber) + Math.Abs(fraction)
            ' Either part can carry the sign: "-3","5" and "3","-5" both give -3.5. A whole part
            ' of "-0" parses to 0, so "-0","5" gives 0.5.
            concatOfMagnitudes = If(wholeNumber < 0 Or fraction < 0, concatOfMagnitudes * -1, concatOfMagnitudes)
            Return concatOfMagnitudes
        End Function

    End Class
End Namespace
