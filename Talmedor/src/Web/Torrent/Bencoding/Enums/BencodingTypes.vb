' The four bencoded kinds (string, integer, list, dictionary) as distinct powers of two.
Namespace Web.Torrent.Bencoding.Enums
    Public Enum BencodingTypes
        BString = 1
        BInteger = 2
        BList = 4
        BDictionary = 8
    End Enum
End Namespace
