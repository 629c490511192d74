' Maps one ShowstopperNode to and from its id, name and active child elements; Save writes them
' inside the element its caller has already opened, and Create reads them back from that element.
Imports Zenletix.SpikemarkCore.Persistence.V2

Namespace Persistence.V2

    Public Class ShowstopperNodeDataMapper
        Implements IShowstopperNodeDataMapper

#Region " IDataMapper implementation "

#Region " Save "
        Public Sub Save(ByVal writer As System.Xml.XmlWriter, ByVal item As Object) Implements IDataMapper.Save

            ' DirectCast throws InvalidCastException for anything that is not a ShowstopperNode.
            Dim sd As ShowstopperNode = DirectCast(item, ShowstopperNode)

            writer.WriteStartElement("id")
            writer.WriteValue(sd.Id)
            writer.WriteEndElement()

            writer.WriteStartElement("name")
            writer.WriteValue(sd.Name)
            writer.WriteEndElement()

            writer.WriteStartElement("active")
            writer.WriteValue(sd.Active)
            writer.WriteEndElement()

            ' Clearing the flag after writing marks the node as matching what was just saved.
            sd.IsDirty = False

        End Sub
#End Region

#Region " Load "
        Public Function Load(ByVal e As System.Xml.Linq.XElement) As ShowstopperNode Implements IShowstopperNodeDataMapper.Load

            Return Create(e, Nothing)

        End Function
#End Region

#Region " Create "
        Private Function Create(e As System.Xml.Linq.XElement, Optional owner As Object = Nothing) As Object Implements IDataMapper.Create

            Dim id As Integer
            ' The id is read first because the ShowstopperNode constructor needs it; name and
            ' active are filled in afterwards.
            ParseInteger(id, e.Elements(XName.Get("id")).Value)

            Dim sd As New ShowstopperNode(id, Nothing)

            ParseString(sd.Name, e.Elements(XName.Get("name")).Value)
            ParseBoolean(sd.Active, e.Elements(XName.Get("active")).Value)

            sd.IsDirty = False

            Return sd

        End Function
#End Region


#End Region


    End Class

End Namespace
