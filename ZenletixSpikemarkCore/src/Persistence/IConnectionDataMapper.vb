' Builds an IConnection from an XML element, on top of the generic mapper.
Namespace Persistence
    Public Interface IConnectionDataMapper
        Inherits IDataMapper

        Function Load(e As XElement) As IConnection

    End Interface
End Namespace
