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
        Dim materialData As SceneryMaterialData = item

        ' A missing material file is written as an empty element rather than left out, so all six
        ' elements are always present. The element names must match those read in Create.
        writer.WriteStartElement("topMaterialFile")
        If materialData.TopMaterialFile Is Nothing Then
            writer.WriteValue("")
        Else
            writer.WriteValue(materialData.TopMaterialFile.FileName)
        End If
        writer.WriteEndElement()

        writer.WriteStartElement("bottomMaterialFile")
        If materialData.BottomMaterialFile Is Nothing Then
            writer.WriteValue("")
        Else
            writer.WriteValue(materialData.BottomMaterialFile.FileName)
        End If
        writer.WriteEndElement()

        writer.WriteStartElement("leftMaterialFile")
        If materialData.LeftMaterialFile Is Nothing Then
            writer.WriteValue("")
        Else
            writer.WriteValue(materialData.LeftMaterialFile.FileName)
        End If
        writer.WriteEndElement()

        writer.WriteStartElement("rightMaterialFile")
        If materialData.RightMaterialFile Is Nothing Then
            writer.WriteValue("")
        Else
            writer.WriteValue(materialData.RightMaterialFile.FileName)
        End If
        writer.WriteEndElement()

        writer.WriteStartElement("frontMaterialFile")
        If materialData.FrontMaterialFile Is Nothing Then
            writer.WriteValue("")
        Else
            writer.WriteValue(materialData.FrontMaterialFile.FileName)
        End If
        writer.WriteEndElement()

        writer.WriteStartElement("backMaterialFile")
        If materialData.BackMaterialFile Is Nothing Then
            writer.WriteValue("")
        Else
            writer.WriteValue(materialData.BackMaterialFile.FileName)
        End If
        writer.WriteEndElement()

        ' Dirty flags are cleared only after all six elements have been written, so if a write
        ' throws, the files stay marked as changed.
        If materialData.TopMaterialFile IsNot Nothing Then materialData.TopMaterialFile.IsDirty = False
        If materialData.BottomMaterialFile IsNot Nothing Then materialData.BottomMaterialFile.IsDirty = False
        If materialData.LeftMaterialFile IsNot Nothing Then materialData.LeftMaterialFile.IsDirty = False
        If materialData.RightMaterialFile IsNot Nothing Then materialData.RightMaterialFile.IsDirty = False
        If materialData.FrontMaterialFile IsNot Nothing Then materialData.FrontMaterialFile.IsDirty = False
        If materialData.BackMaterialFile IsNot Nothing Then materialData.BackMaterialFile.IsDirty = False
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
        Dim materialData As SceneryMaterialData = _scenery.SceneryMaterial

        XMLHelper.ParseString(materialData.TopMaterialFile.FileName, e.<topMaterialFile>.Value)
        XMLHelper.ParseString(materialData.BottomMaterialFile.FileName, e.<bottomMaterialFile>.Value)
        XMLHelper.ParseString(materialData.LeftMaterialFile.FileName, e.<leftMaterialFile>.Value)
        XMLHelper.ParseString(materialData.RightMaterialFile.FileName, e.<rightMaterialFile>.Value)
        XMLHelper.ParseString(materialData.FrontMaterialFile.FileName, e.<frontMaterialFile>.Value)
        XMLHelper.ParseString(materialData.BackMaterialFile.FileName, e.<backMaterialFile>.Value)
        ' Values just read from the file are not user changes, so every file is marked clean.
        materialData.TopMaterialFile.IsDirty = False
        materialData.BottomMaterialFile.IsDirty = False
        materialData.LeftMaterialFile.IsDirty = False
        materialData.RightMaterialFile.IsDirty = False
        materialData.FrontMaterialFile.IsDirty = False
        materialData.BackMaterialFile.IsDirty = False
        Return materialData
    End Function

#End Region 'Load

End Class
