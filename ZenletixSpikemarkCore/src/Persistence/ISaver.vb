' Writes the assigned Show and a list of settings to an XmlWriter, using the inherited mappers.
Imports System.Xml

Namespace Persistence
    Public Interface ISaver
        Inherits IPersistentObjects

        Property Show() As Show

        Sub Save(ByVal writer As XmlWriter, ByVal settings As Generic.List(Of ISettings))

    End Interface
End Namespace
