Namespace Persistence.V2
    ''' <summary>
    ''' Facts of the version 2 file format.
    ''' </summary>
    Public NotInheritable Class V2Node

        ''' <summary>
        ''' A file whose version element reads 2.
        ''' </summary>
        Public Const V2_VERSION As Disk.SaveVersion = Disk.SaveVersion.V2

    End Class
End Namespace
