Namespace Spikes

''' <summary>
'''  This spike does nothing but represent a particular set of outputs as decided by the user.
''' </summary>
Public Class FxSpike
    Inherits Spike

#Region "private fields"

    ''' <summary>
    ''' The state that the first output will be placed to when this FxSpike hits. Interpreted in conjunction with its Polarity field.
    ''' </summary>
    ''' <remarks> If the Polarity field is Solenoid, then this value corresponds to True for on, False for off.(as bool)
    ''' If the Polarity field is Motor, then this value corresponds to the StopDirection, that is, True for Direction1.</remarks>
    ''' <remarks>This value corresponds to plcForce.</remarks>
    Dim _out1 As Stagehand.SwitchState

    ''' <summary>
    ''' The state that the second output will be placed to when this FxSpike hits. Interpreted in conjunction with its Polarity field.
    ''' </summary>
    ''' <remarks> If the Polarity field is Solenoid, then this value corresponds to True for on, False for off.(as bool)
    ''' If the Polarity field is Motor, then this value corresponds to the StopDirection, that is, True for Direction1.</remarks>
    ''' <remarks>This value corresponds to plcForce.</remarks>
    Dim _out2 As Stagehand.SwitchState

    ''' <summary>
    ''' The state that the third output will be placed to when this FxSpike hits. Interpreted in conjunction with its Polarity field.
    ''' </summary>
    ''' <remarks> If the Polarity field is Solenoid, then this value corresponds to True for on, False for off.(as bool)
    ''' If the Polarity field is Motor, then this value corresponds to the StopDirection, that is, True for Direction1.</remarks>
    ''' <remarks>This value corresponds to plcForce.</remarks>
    Dim _out3 As Stagehand.SwitchState
    ''' <summary>
    ''' The state that the fourth output will be placed to when this FxSpike hits. Interpreted in conjunction with its Polarity field.
    ''' </summary>
    ''' <remarks> If the Polarity field is Solenoid, then this value corresponds to True for on, False for off.(as bool)
    ''' If the Polarity field is Motor, then this value corresponds to the StopDirection, that is, True for Direction1.</remarks>
    ''' <remarks>This value corresponds to plcForce.</remarks>
    Dim _out4 As Stagehand.SwitchState
    ''' <summary>
    ''' A new Guid is made in every constructor; this is the id that Save writes.
    ''' </summary>
    Dim _guid As Guid

#End Region
#Region "constructor"
    ''' <summary>
    ''' Constructs the fxspike based on nothing.
    ''' </summary>
    ''' <remarks> To be used externally, when the property values will need to be set in an XmlReader.  </remarks>
    Public Sub New()
        ' All four outputs start Unknown.
        Me.New("", Stagehand.SwitchState.Unknown, Stagehand.SwitchState.Unknown, Stagehand.SwitchState.Unknown, Stagehand.SwitchState.Unknown)
    End Sub

    ''' <summary>
    ''' Construct based on provided values.
    ''' </summary>
    ''' <remarks> To be used externally if the values are known </remarks>
    ''' <param name="name">spike name (not likely used) </param>
    ''' <param name="out1">Marche + </param>
    ''' <param name="out2">Marche - </param>
    ''' <param name="out3">Accelerazione </param>
    ''' <param name="out4">Decelerazione </param>
    Public Sub New(name As String, out1 As Stagehand.SwitchState, out2 As Stagehand.SwitchState,
                   out3 As Stagehand.SwitchState, out4 As Stagehand.SwitchState)
        _name = name
        _out1 = out1
        _out2 = out2
        _out3 = out3
        _out4 = out4
        _guid = Guid.NewGuid()
    End Sub

#End Region

#Region "properties"
    ''' <summary>
    ''' State of the previous motor command within the current sequence step.
    ''' </summary>
    ''' <remarks>Marche +</remarks>
    Public Property Output1 As Stagehand.SwitchState
        Get
            Return _out1
        End Get
        Set(newValue As Stagehand.SwitchState)
            ' Each output setter marks the spike dirty only when the state actually changes.
            If newValue <> _out1 Then
                _out1 = newValue
                NotifyPropertyChanged("Output1")
                IsDirty = True
            End If
        End Set
    End Property

    ''' <summary>
    ''' State of the previous motor command within the current sequence step.
    ''' </summary>
    ''' <remarks> Marche - </remarks>
    Public Property Output2 As Stagehand.SwitchState
        Get
            Return _out2
        End Get
        Set(newValue As Stagehand.SwitchState)
            If newValue <> _out2 Then
                _out2 = newValue
                NotifyPropertyChanged("Output2")
                IsDirty = True
            End If
        End Set
    End Property
    ''' <summary>
    ''' State of the previous output within the current sequence step.
    ''' </summary>
    ''' <remarks> Accelerazione </remarks>
    Public Property Output3 As Stagehand.SwitchState
        Get
            Return _out3
        End Get
        Set(newValue As Stagehand.SwitchState)
            If newValue <> _out3 Then
                _out3 = newValue
                NotifyPropertyChanged("Output3")
                IsDirty = True
            End If
        End Set
    End Property
    ''' <summary>
    ''' State of the previous output within the current sequence step.
    ''' </summary>
    ''' <remarks> Decelerazione </remarks>
    Public Property Output4 As Stagehand.SwitchState
        Get
            Return _out4
        End Get
        Set(newValue As Stagehand.SwitchState)
            If newValue <> _out4 Then
                _out4 = newValue
                NotifyPropertyChanged("Output4")
                IsDirty = True
            End If
        End Set
    End Property
#End Region

#Region "public methods"
    ''' <summary>
    ''' Writes only name, id and value child elements; the caller owns the enclosing element. The
    ''' four output states are not written here.
    ''' </summary>
    Public Sub Save(writer As Xml.XmlWriter)
        writer.WriteStartElement("name")
        writer.WriteValue(Name)
        writer.WriteEndElement()

        writer.WriteStartElement("id")
        writer.WriteValue(Me._guid.ToString())
        writer.WriteEndElement()

        writer.WriteStartElement("value")
        writer.WriteValue(Me.Value)
        writer.WriteEndElement()

        ' Cleared only after every write succeeds; if the writer throws, IsDirty stays set.
        IsDirty = False
    End Sub

    ''' <summary>
    ''' Returns a plain Spike, not an FxSpike, so output states and type do not come back from this
    ''' XML. Each Single call throws if its element is missing or repeated.
    ''' </summary>
    Public Shared Shadows Function Create(e As XElement) As Spike
        'deserialize the spike
        Dim spikeGuid As Guid
        XMLHelper.ParseGUID(spikeGuid, (From id In e.<id> Select id.Value).Single())

        ' Keeps the saved id rather than making a new one.
        Dim newSpike As Spike = New Spike(spikeGuid)
        Dim spikeName As String = newSpike.Name
        XMLHelper.ParseString(spikeName, (From n In e.<name> Select n.Value).Single())
        newSpike.Name = spikeName
        Dim spikeValue As Double = newSpike.Value
        XMLHelper.ParseDouble(spikeValue, (From v In e.<value> Select v.Value).Single())
        newSpike.Value = spikeValue

        ' Loading leaves the spike clean even though Name and Value were just assigned.
        newSpike.IsDirty = False
        Return newSpike

    End Function

    Public Overrides Function ToString() As String
        ' Fixed label, whatever the name or outputs.
        Return "Fx Spike"
    End Function
#End Region

End Class
End Namespace
