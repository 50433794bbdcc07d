' Enums for caching: how a cache directory is managed, whether entries expire, an entry's state
' and its storage format. All start at 1, so a zero value matches no member in any of them.
Namespace MemoryManagement.Enums

#Region "Enums"

#Region "Cache Directory Types Enum"

    Public Enum CacheDirectoryTypes
        FullyManaged = 1
        ObserveAndDelete = 2
        Profiles = 3
    End Enum

#End Region

#Region "Cache Expiration Types"

    ''' <summary>
    ''' None is 1, so a default zero value is not None.
    ''' </summary>
    Public Enum CacheExpirationTypes
        None = 1
        Time = 2
    End Enum

#End Region

#Region "Cache State Types"

    Public Enum CacheStates
        Valid = 1
        Invalid = 2
        Expired = 3
        NonExistent = 4
    End Enum

#End Region

#Region "Cache Types Enum"

    Public Enum CacheTypes
        Binary = 1
        Xml = 2
        Xaml = 3
        Yaml = 4
        Json = 5
        [External] = 6
        [Custom] = 7
    End Enum

#End Region

#End Region

End Namespace
