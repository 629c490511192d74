' Writes and reads the node collection of a Showstopper as XML, handing each node's fields to the
' ShowstopperNodeMapper property, which must be assigned before Save or Load. Save emits one
' showstopperNode element per node for the node mapper to fill; Load finds those elements at any
' depth and rebuilds each node.
Imports Zenletix.SpikemarkCore.Persistence.V2

Namespace Persistence.V2

    Public Class ShowstopperDataMapper
        Implements IShowstopperDataMapper

#Region " IDataMapper implementation "

        Public Property ShowstopperNodeMapper As IShowstopperNodeDataMapper Implements IShowstopperDataMapper.ShowstopperNodeMapper

#Region " Save "
        Public Sub Save(ByVal writer As System.Xml.XmlWriter, ByVal item As Object) Implements IDataMapper.Save

            ' TryCast means an item that is not a Showstopper produces no output rather than an
            ' error.
            Dim sd As Showstopper = TryCast(item, Showstopper)

            If Not sd Is Nothing Then

                For Each n As KeyValuePair(Of Integer, ShowstopperNode) In sd.Nodes

                    writer.WriteStartElement("showstopperNode")

                    ShowstopperNodeMapper.Save(writer, n.Value)

                    writer.WriteEndElement()

                Next

            End If

        End Sub
#End Region

#Region " Load "
        Public Function Load(ByVal e As System.Xml.Linq.XElement) As Showstopper Implements IShowstopperDataMapper.Load

            Return Create(e, Nothing)

        End Function
#End Region

#Region " Create "
        Private Function Create(e As System.Xml.Linq.XElement, Optional owner As Object = Nothing) As Object Implements IDataMapper.Create

            Dim sd As New Showstopper

            For Each sn As XElement In e.Descendants(XName.Get("showstopperNode"))

                Dim node As ShowstopperNode = ShowstopperNodeMapper.Load(sn)

                ' Assigning by Id means two saved nodes with the same Id leave only the later one.
                sd.Nodes(node.Id) = node

            Next

            sd.IsDirty = False

            Return sd

        End Function
#End Region


#End Region


    End Class

End Namespace
