' Torrent layout: unknown, single file or multiple files, as distinct powers of two.
Namespace Web.Torrent.Enums

#Region "Enums"

#Region "Torrent File Modes Enum"

    Public Enum TorrentFileModes
        Unknown = 1
        SingleFile = 2
        MultipleFile = 4
    End Enum

#End Region

#End Region

End Namespace
