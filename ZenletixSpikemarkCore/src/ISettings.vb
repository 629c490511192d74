' Settings that are saved through an XmlWriter and loaded from an XDocument.
Imports System.Xml
Imports System.Xml.Linq

Public Interface ISettings

    Sub Save(writer As XmlWriter)

    Sub Load(doc As XDocument)

End Interface
