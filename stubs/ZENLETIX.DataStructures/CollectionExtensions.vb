' Stand-in for the ZENLETIX.DataStructures library (not available): the module of collection
' extension methods. The three parts only import it (ControlDevicesPopOut.xaml.vb) and call none of
' its methods, so it holds none.
Namespace ZENLETIX.DataStructures

    ''' <summary>
    ''' Extension methods for collections; none is called by the three parts.
    ''' </summary>
    Public Module CollectionExtensions

    End Module

End Namespace
