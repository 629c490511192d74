' Saves a Spike's name, Guid and value strategy settings as XML and rebuilds a Spike from them.
' Load passes its position provider through the owner argument and its motion parameter provider
' to ReallyCreate, which chooses the strategy class from the saved type name; Create, the
' IDataMapper entry point, reaches the same code with no motion parameter provider. Elements
' written without a valueStrategy block are read as a plain value instead.
Namespace Persistence.V2

    Public Class SpikeDataMapper
        Implements ISpikeDataMapper

#Region " IDataMapper implementation "

#Region " Save "
        Public Sub Save(ByVal writer As System.Xml.XmlWriter, ByVal obj As Object) Implements IDataMapper.Save

            ' DirectCast rejects anything other than a Spike with InvalidCastException.
            Dim s As Spikes.Spike = DirectCast(obj, Spikes.Spike)

            WriteElement(writer, "name", s.Name)

            WriteElement(writer, "id", s.ID.ToString)

            writer.WriteStartElement("valueStrategy")

            ' The type written here is what the Select Case in ReallyCreate matches on, so
            ' StrategyName must return one of those names for the strategy to be rebuilt on load.
            WriteElement(writer, "type", s.ValueStrategy.StrategyName)
            WriteElement(writer, "value", s.ValueStrategy.Value)
            WriteElement(writer, "factor", s.ValueStrategy.Factor)
            WriteElement(writer, "offset", s.ValueStrategy.Offset)

            writer.WriteEndElement()

            s.IsDirty = False

        End Sub
#End Region

#Region " Load "
        Public Function Load(ByVal e As System.Xml.Linq.XElement, _
                             ByVal positionProvider As Spikes.IPositionValueProvider, _
                             ByVal motionParameterProvider As IMotionParameterProvider) As Spikes.Spike _
                    Implements ISpikeDataMapper.Load

            Return CType(ReallyCreate(e, positionProvider, motionParameterProvider), Spikes.Spike)

        End Function
#End Region

#Region " Create "
        Private Overloads Function Create(e As System.Xml.Linq.XElement, Optional owner As Object = Nothing) As Object Implements IDataMapper.Create

            Return ReallyCreate(e, owner)

        End Function

        ''' <summary>
        ''' owner is cast to IPositionValueProvider for every strategy except simple, so callers
        ''' expecting those strategies must supply the provider in that argument.
        ''' </summary>
        Private Function ReallyCreate(ByVal e As System.Xml.Linq.XElement, ByVal owner As Object, Optional ByVal motionParams As IMotionParameterProvider = Nothing) As Object

            Dim id As Guid
            ParseGUID(id, e.Elements(XName.Get("id")).Value)

            Dim s As New Spikes.Spike(id)

            ParseString(s.Name, e.Elements(XName.Get("name")).Value)

            s.IsDirty = False

            If Not e.Elements(XName.Get("valueStrategy")).Any Then ' Version 1.3.4 and earlier
                ParseDouble(s.Value, e.Elements(XName.Get("value")).Value)
            Else ' Version 1.4 and later
                Dim strategy As Spikes.SpikeValueStrategy

                ' Example: a type of increment builds an IncrementValueStrategy from the position
                ' provider and motion parameters, then value, factor and offset are parsed onto it
                ' before it is attached to the spike.
                Select Case e.Elements(XName.Get("valueStrategy")).Elements(XName.Get("type")).Value
                    Case "simple"
                        strategy = New Spikes.SimpleValueStrategy()

                    Case "increment"
                        strategy = New Spikes.IncrementValueStrategy(CType(owner, Spikes.IPositionValueProvider), motionParams)
                    Case "nearestForwardMultiple"
                        strategy = New Spikes.NearestForwardMultipleValueStrategy(CType(owner, Spikes.IPositionValueProvider), motionParams)
                    Case "nearestReverseMultiple"
                        strategy = New Spikes.NearestReverseMultipleValueStrategy(CType(owner, Spikes.IPositionValueProvider), motionParams)
                    Case "nearestMultiple"
                        strategy = New Spikes.NearestMultipleValueStrategy(CType(owner, Spikes.IPositionValueProvider), motionParams)
                End Select

                ParseDouble(strategy.Value, e.Elements(XName.Get("valueStrategy")).Elements(XName.Get("value")).Value)
                ParseDouble(strategy.Factor, e.Elements(XName.Get("valueStrategy")).Elements(XName.Get("factor")).Value)
                ParseDouble(strategy.Offset, e.Elements(XName.Get("valueStrategy")).Elements(XName.Get("offset")).Value)
                s.ValueStrategy = strategy

            End If


            Return s

        End Function
#End Region

#End Region

    End Class

End Namespace
