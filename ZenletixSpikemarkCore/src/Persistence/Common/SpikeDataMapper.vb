' Serializes a spike's name, id and value strategy to XML. It rebuilds a spike from either a newer
' layout with a valueStrategy block or an older one holding a bare value. Load and the IDataMapper
' Create entry both go through ReallyCreate. Load passes a position provider and a
' motion-parameter provider, while Create passes only its owner, so motion parameters are Nothing
' on that path.
Imports System.Xml
Imports System.Xml.Linq
Imports Zenletix.SpikemarkCore.Spikes

Namespace Persistence.Common
Public Class SpikeDataMapper
    Implements ISpikeDataMapper

    Public Sub Save(writer As XmlWriter, obj As Object) Implements ISpikeDataMapper.Save
        Dim s As Spike = DirectCast(obj, Spike)
        XMLHelper.WriteElement(writer, "name", s.Name)
        XMLHelper.WriteElement(writer, "id", s.ID.ToString())
        writer.WriteStartElement("valueStrategy")
        XMLHelper.WriteElement(writer, "type", s.ValueStrategy.StrategyName)
        XMLHelper.WriteElement(writer, "value", s.ValueStrategy.Value)
        XMLHelper.WriteElement(writer, "factor", s.ValueStrategy.Factor)
        XMLHelper.WriteElement(writer, "offset", s.ValueStrategy.Offset)
        writer.WriteEndElement()

        ' Saving marks the spike clean, so its values count as persisted once they are written.
        s.IsDirty = False
    End Sub

    Public Function Load(e As XElement, ByVal positionProvider As IPositionValueProvider, motionParameterProvider As IMotionParameterProvider) As Spike Implements ISpikeDataMapper.Load
        Return DirectCast(ReallyCreate(e, positionProvider, motionParameterProvider), Spike)
    End Function

    Private Function CreateSpike(e As XElement, Optional owner As Object = Nothing) As Object Implements IDataMapper.Create
        ' owner has to be an IPositionValueProvider whenever the saved strategy is not simple,
        ' because ReallyCreate casts it for those strategy types.
        Return ReallyCreate(e, owner)
    End Function

    Private Function ReallyCreate(e As XElement, ByVal owner As Object, Optional motionParams As IMotionParameterProvider = Nothing) As Object
        Dim id As Guid
        ParseGUID(id, e.Elements(XName.Get("id", "")).Value)

        Dim s = New Spike(id)
        ParseString(s.Name, e.Elements(XName.Get("name", "")).Value)

        s.IsDirty = False

        ' First check to see if this is the old style XML format.
        If Not e.Elements(XName.Get("valueStrategy", "")).Any Then
            ParseDouble(s.Value, e.Elements(XName.Get("value", "")).Value)
            Return s
        End If

        ' Otherwise we have a newer style.
        Dim strategyType As String = e.Elements(XName.Get("valueStrategy", "")).Elements(XName.Get("type", "")).Value
        Dim strategy As SpikeValueStrategy

        ' The saved type name picks the strategy class. For example, "increment" yields an
        ' IncrementValueStrategy bound to owner and motionParams; only "simple" needs neither of
        ' them.
        Select Case strategyType
            Case "simple"
                strategy = New SimpleValueStrategy
            Case "increment"
                strategy = New IncrementValueStrategy(DirectCast(owner, IPositionValueProvider), motionParams)
            Case "nearestForwardMultiple"
                strategy = New NearestForwardMultipleValueStrategy(DirectCast(owner, IPositionValueProvider), motionParams)
            Case "nearestReverseMultiple"
                strategy = New NearestReverseMultipleValueStrategy(DirectCast(owner, IPositionValueProvider), motionParams)
            Case "nearestMultiple"
                strategy = New NearestMultipleValueStrategy(DirectCast(owner, IPositionValueProvider), motionParams)
        End Select

        ' Set the value.
        ParseDouble(strategy.Value, e.Elements(XName.Get("valueStrategy", "")).Elements(XName.Get("value", "")).Value)
        ParseDouble(strategy.Factor, e.Elements(XName.Get("valueStrategy", "")).Elements(XName.Get("factor", "")).Value)
        ParseDouble(strategy.Offset, e.Elements(XName.Get("valueStrategy", "")).Elements(XName.Get("offset", "")).Value)

        s.ValueStrategy = strategy
        Return s
    End Function
End Class
End Namespace
