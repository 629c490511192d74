' Loads a Showstopper from XML and exposes a node mapper property for loading ShowstopperNode
' elements.
Namespace Persistence
    Public Interface IShowstopperDataMapper
        Inherits IDataMapper

        Property ShowstopperNodeMapper As IShowstopperNodeDataMapper

        Function Load(e As XElement) As Showstopper

    End Interface

    Public Interface IShowstopperNodeDataMapper
        Inherits IDataMapper

        Function Load(e As XElement) As ShowstopperNode

    End Interface
End Namespace
