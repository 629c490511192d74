' Converts an Fx object, with its connection and poller settings, to a flat run of XML child
' elements and back. Save writes these children into whatever element the caller has already
' opened, then marks the Fx and its connection clean. Load hands the element to the private
' Create. Create builds a new Fx from the stored id and fills each property from the child element
' of the matching name, so element order matters only when writing.
Namespace Persistence.Common
    ''' <summary>
    ''' Maps Fx model objects to and from XML representation for persistence.
    ''' </summary>
    Public Class FxDataMapper
        Implements IFxDataMapper

        Public Property ConnectionMapper As IConnectionDataMapper Implements IFxDataMapper.ConnectionMapper

        ''' <summary>
        ''' Writes the XML representation of the specified entity to the specified
        ''' writer.
        ''' </summary>
        ''' <param name="writer">The writer to be written to.</param>
        ''' <param name="item">The entity to be persisted.</param>
        Public Sub Save(ByVal writer As System.Xml.XmlWriter, ByVal item As Object) Implements IDataMapper.Save
            ' The cast throws InvalidCastException when item is not an Fx, and nothing is written
            ' in that case.
            Dim fxItem As Fx = CType(item, Fx)

            writer.WriteStartElement("name")
            writer.WriteValue(fxItem.Name)
            writer.WriteEndElement()

            writer.WriteStartElement("id")
            ' The Guid is stored in its string form, which Create parses back into the id passed
            ' to the Fx constructor.
            writer.WriteValue(fxItem.ID.ToString())
            writer.WriteEndElement()

            writer.WriteStartElement("ipAddress")
            writer.WriteValue(fxItem.Connection.Address)
            writer.WriteEndElement()

            writer.WriteStartElement("pollingInterval")
            writer.WriteValue(fxItem.ConnectionPoller.PollingInterval)
            writer.WriteEndElement()

            writer.WriteStartElement("autoRepair")
            ' WriteValue on a Boolean emits the XML forms true or false, which Create reads back
            ' with ParseBoolean.
            writer.WriteValue(fxItem.Connection.IsAutoReconnect)
            writer.WriteEndElement()

            writer.WriteStartElement("input1Name")
            writer.WriteValue(fxItem.Input1Name)
            writer.WriteEndElement()

            writer.WriteStartElement("input2Name")
            writer.WriteValue(fxItem.Input2Name)
            writer.WriteEndElement()

            writer.WriteStartElement("input3Name")
            writer.WriteValue(fxItem.Input3Name)
            writer.WriteEndElement()

            writer.WriteStartElement("input4Name")
            writer.WriteValue(fxItem.Input4Name)
            writer.WriteEndElement()

            writer.WriteStartElement("output1Name")
            writer.WriteValue(fxItem.Output1Name)
            writer.WriteEndElement()

            writer.WriteStartElement("output2Name")
            writer.WriteValue(fxItem.Output2Name)
            writer.WriteEndElement()

            writer.WriteStartElement("output3Name")
            writer.WriteValue(fxItem.Output3Name)
            writer.WriteEndElement()

            writer.WriteStartElement("output4Name")
            writer.WriteValue(fxItem.Output4Name)
            writer.WriteEndElement()

            ' The flags are cleared only after every element above has been written; if any write
            ' throws, both flags stay as they were.
            fxItem.Connection.IsDirty = False
            fxItem.IsDirty = False
        End Sub

        ''' <summary>
        ''' Loads the specified entity from the XML representation.
        ''' </summary>
        ''' <param name="e">The xml data to be loaded from.</param>
        Public Function Load(ByVal e As System.Xml.Linq.XElement) As Fx Implements IFxDataMapper.Load
            ' Create returns Object to satisfy IDataMapper.Create, so the result is cast back to
            ' Fx here.
            Return CType(Create(e), Fx)
        End Function

        ''' <summary>
        ''' Creates a new entity using the specified XElement.
        ''' </summary>
        ''' <param name="e">The XElement containing the necessary data.</param>
        ''' <param name="owner">An optional parameter; it is not used.</param>
        Private Function Create(ByVal e As System.Xml.Linq.XElement, Optional ByVal owner As Object = Nothing) As Object Implements IDataMapper.Create
            Dim fxItem As Fx
            Dim id As Guid = Nothing

            ' On a sequence of elements, VB's Value extension returns the first match's value, or
            ' Nothing when no such child exists, so a missing element reaches the helper as
            ' Nothing instead of throwing here.
            XMLHelper.ParseGUID(id, e.Elements("id").Value)
            ' The Fx must exist before the other fields are read, because Connection and
            ' ConnectionPoller are taken from this new instance.
            fxItem = New Fx(id)
            ' Passing a property ByRef makes VB copy its value in and then call the setter with
            ' the helper's result after it returns.
            XMLHelper.ParseString(fxItem.Name, e.Elements("name").Value)
            XMLHelper.ParseString(fxItem.Connection.Address, e.Elements("ipAddress").Value)
            XMLHelper.ParseString(fxItem.ConnectionPoller.PollingInterval, e.Elements("pollingInterval").Value)
            XMLHelper.ParseBoolean(fxItem.Connection.IsAutoReconnect, e.Elements("autoRepair").Value)

            XMLHelper.ParseString(fxItem.Input1Name, e.Elements("input1Name").Value)
            XMLHelper.ParseString(fxItem.Input2Name, e.Elements("input2Name").Value)
            XMLHelper.ParseString(fxItem.Input3Name, e.Elements("input3Name").Value)
            XMLHelper.ParseString(fxItem.Input4Name, e.Elements("input4Name").Value)
            XMLHelper.ParseString(fxItem.Output1Name, e.Elements("output1Name").Value)
            XMLHelper.ParseString(fxItem.Output2Name, e.Elements("output2Name").Value)
            XMLHelper.ParseString(fxItem.Output3Name, e.Elements("output3Name").Value)
            XMLHelper.ParseString(fxItem.Output4Name, e.Elements("output4Name").Value)

            ' A freshly loaded object ends in the same clean state as one just saved.
            fxItem.Connection.IsDirty = False
            fxItem.IsDirty = False
            Return fxItem
        End Function
    End Class

End Namespace
