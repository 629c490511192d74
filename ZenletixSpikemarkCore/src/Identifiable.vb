Imports Zenletix.SpikemarkCore.Collections

''' <summary>
''' Nothing here enforces the system-wide uniqueness of Name. Implementers and callers must keep
''' names distinct.
''' </summary>
Public Interface Identifiable

#Region "Properties"

    ''' <summary>Unique, persistable name for this object.  If used in spikemark, must be unique system-wide</summary>
    ''' <remarks>ALWAYS set this in the constructor if the class implements this interface!  Do not set an actual backing for this.</remarks>
    Property Name() As String

#End Region

End Interface
