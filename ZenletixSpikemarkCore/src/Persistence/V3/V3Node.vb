Namespace Persistence.V3
    ''' <summary>
    ''' Facts of the version 3 file format.
    ''' </summary>
    Public NotInheritable Class V3Node

        ''' <summary>
        ''' A file whose version element reads 3, as Version3Saver writes it.
        ''' </summary>
        Public Const V3_VERSION As Disk.SaveVersion = Disk.SaveVersion.V3

    End Class
End Namespace
