Imports System.Xml

''' <summary>
''' Maps the six side material file names of a scenery to and from project XML. Load must run before
''' Create, because Create fills the material data of the scenery stored by Load.
''' </summary>
Public Class SceneryMaterialDataMapper
    Implements ISceneryMaterialDataMapper

    Dim _scenery As Scenery

#Region "Save"

    ''' <summary>
    ''' Save XML properties for the scenery portion of Stifle-I4 project to an .xml file
    ''' </summary>
    ''' <param name="writer">XmlWriter object that has been opened, and will be closed by the caller.</param>
    ''' <param name="item">The object item (SceneryMaterialData) to save to the .xml file</param>
    Public Sub Save(writer As XmlWriter, item As Object) Implements Persistence.IDataMapper.Save
        ' The item is expected to be a SceneryMaterialData.
        Dim builder As SceneryMaterialData = item

        ' A missing material file is written as an empty element rather than left out, so all six
        ' elements are always present. The element names must match those read in Create.
        writer.WriteStartElement("topMaterialFile")
        If builder.TopMaterialFile Is Nothing Then
            writer.WriteValue("")
        Else
            writer.WriteValue(builder.TopMaterialFile.FileName)
        End If
        writer.WriteEndElement()

        writer.WriteStartElement("bottomMaterialFile")
        If builder.BottomMaterialFile Is Nothing Then
            writer.WriteValue("")
        Else
            writer.WriteValue(builder.BottomMaterialFile.FileName)
        End If
        writer.WriteEndElement()

        writer.WriteStartElement("leftMaterialFile")
        If builder.LeftMaterialFile Is Nothing Then
            writer.WriteValue("")
        Else
            writer.WriteValue(builder.LeftMaterialFile.FileName)
        End If
        writer.WriteEndElement()

        writer.WriteStartElement("rightMaterialFile")
        If builder.RightMaterialFile Is Nothing Then
            writer.WriteValue("")
        Else
            writer.WriteValue(builder.RightMaterialFile.FileName)
        End If
        writer.WriteEndElement()

        writer.WriteStartElement("frontMaterialFile")
        If builder.FrontMaterialFile Is Nothing Then
            writer.WriteValue("")
        Else
            writer.WriteValue(builder.FrontMaterialFile.FileName)
        End If
        writer.WriteEndElement()

        writer.WriteStartElement("backMaterialFile")
        If builder.BackMaterialFile Is Nothing Then
            writer.WriteValue("")
        Else
            writer.WriteValue(builder.BackMaterialFile.FileName)
        End If
        writer.WriteEndElement()

        ' Dirty flags are cleared only after all six elements have been written, so if a write
        ' throws, the files stay marked as changed.
        If builder.TopMaterialFile IsNot Nothing Then builder.TopMaterialFile.IsDirty = False
        If builder.BottomMaterialFile IsNot Nothing Then builder.BottomMaterialFile.IsDirty = False
        If builder.LeftMaterialFile IsNot Nothing Then builder.LeftMaterialFile.IsDirty = False
        If builder.RightMaterialFile IsNot Nothing Then builder.RightMaterialFile.IsDirty = False
        If builder.FrontMaterialFile IsNot Nothing Then builder.FrontMaterialFile.IsDirty = False
        If builder.BackMaterialFile IsNot Nothing Then builder.BackMaterialFile.IsDirty = False
    End Sub

#End Region 'Save

#Region "Load"

    ''' <summary>
    ''' Load the scenery material file names from the .xml element into the material data of the given scenery.
    ''' </summary>
    ''' <param name="e">Element from the .xml file which contains the scenery material data</param>
    ''' <param name="m">Scenery object related to loaded scenery object</param>
    Public Function Load(e As XElement, m As Scenery) As SceneryMaterialData Implements ISceneryMaterialDataMapper.Load
        ' Create gets no scenery through the interface, so it is kept here first. Calling Create
        ' before any Load throws, because _scenery is still Nothing.
        _scenery = m ' Used by Create(...) function during load
        Return Create(e)
    End Function

    ''' <summary>
    ''' Fill the material data of the current scenery from the material file sub-elements of the .xml element.
    ''' </summary>
    ''' <param name="e">Element from the .xml file which contains the scenery material data</param>
    ''' <param name="owner">Not used, can be nothing or missing.</param>
    Public Function Create(e As XElement, Optional owner As Object = Nothing) As Object Implements Persistence.IDataMapper.Create
        ' The scenery's existing material data is filled in place and returned. Unlike Save, this
        ' requires all six material files to exist.
        Dim l As SceneryMaterialData = _scenery.SceneryMaterial

        XMLHelper.ParseString(l.TopMaterialFile.FileName, e.<topMaterialFile>.Value)
        XMLHelper.ParseString(l.BottomMaterialFile.FileName, e.<bottomMaterialFile>.Value)
        XMLHelper.ParseString(l.LeftMaterialFile.FileName, e.<leftMaterialFile>.Value)
        XMLHelper.ParseString(l.RightMaterialFile.FileName, e.<rightMaterialFile>.Value)
        XMLHelper.ParseString(l.FrontMaterialFile.FileName, e.<frontMaterialFile>.Value)
        XMLHelper.ParseString(l.BackMaterialFile.FileName, e.<backMaterialFile>.Value)
        ' Values just read from the file are not user changes, so every file is marked clean.
        l.TopMaterialFile.IsDirty = False
        l.BottomMaterialFile.IsDirty = False
        l.LeftMaterialFile.IsDirty = False
        l.RightMaterialFile.IsDirty = False
        l.FrontMaterialFile.IsDirty = False
        l.BackMaterialFile.IsDirty = False
        Return l
    End Function

#End Region 'Load

End Class
