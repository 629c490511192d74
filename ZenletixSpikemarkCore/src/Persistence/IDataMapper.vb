' Base mapper that writes an object to XML or creates one from an XElement and an optional owner.
Imports System.Xml

Namespace Persistence
    Public Interface IDataMapper

        Sub Save(writer As XmlWriter, item As Object)
        Function Create(e As XElement, Optional owner As Object = Nothing) As Object

    End Interface
End Namespace
