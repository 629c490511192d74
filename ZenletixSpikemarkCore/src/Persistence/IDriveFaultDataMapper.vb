' Adds a typed DriveFaults Load to the general XML data mapper contract.
Imports System.Xml.Linq

Namespace Persistence
Public Interface IDriveFaultDataMapper : Inherits IDataMapper
    Function Load(e As XElement) As DriveFaults
End Interface
End Namespace
