' Data mapper that builds SceneryMaterialData for a Scenery from an XElement.
Imports System.Xml.Linq

Public Interface ISceneryMaterialDataMapper
    Inherits Persistence.IDataMapper
    Function Load(e As XElement, m As Scenery) As SceneryMaterialData
End Interface
