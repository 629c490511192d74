Namespace PosiStageNet.Chunks

    ''' <summary>
    ''' Chunk ids and protocol version of PosiStageNet 2.03. Ids are unique only among the chunks of
    ''' one parent; a tracker's chunk id is the tracker's ID.
    ''' </summary>
    Public Class ChunkIds
        Public Const HIGH_VERSION As Byte = 2
        Public Const LOW_VERSION As Byte = 3

        ' Data packet (positions), sent every update
        Public Const PSN_DATA_PACKET As UShort = &H6755US
        Public Const PSN_DATA_PACKET_HEADER As UShort = &H0US
        Public Const PSN_DATA_TRACKER_LIST As UShort = &H1US
        Public Const PSN_DATA_TRACKER_POS As UShort = &H0US
        Public Const PSN_DATA_TRACKER_SPEED As UShort = &H1US
        Public Const PSN_DATA_TRACKER_TRGTPOS As UShort = &H5US

        ' Info packet (system and tracker names), sent about once a second
        Public Const PSN_INFO_PACKET As UShort = &H6756US
        Public Const PSN_INFO_PACKET_HEADER As UShort = &H0US
        Public Const PSN_INFO_SYSTEM_NAME As UShort = &H1US
        Public Const PSN_INFO_TRACKER_LIST As UShort = &H2US
        Public Const PSN_INFO_TRACKER_NAME As UShort = &H0US
    End Class

End Namespace
