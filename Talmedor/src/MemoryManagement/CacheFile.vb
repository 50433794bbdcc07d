' Pairs cached data with the time it stays valid, building on the expiration type and cache time
' inherited from CacheFileInformation. The constructor copies metadata from an existing
' CacheFileInformation and then calls SetCachedUntil. HasCacheExpired and IsCacheValid compare the
' stored deadline with local time, and only the Time expiration type ever expires.
Option Explicit On
Option Infer On
#Region "Imports"
Imports ExpirationEnums = Talmedor.MemoryManagement.Enums.CacheExpirationTypes
Imports CacheEnums = Talmedor.MemoryManagement.Enums.CacheTypes
#End Region
Namespace MemoryManagement
#Region "CLASS CacheFile"
    ''' <summary>Represents a file within cache
    ''' </summary>
    <Serializable>
    Public Class CacheFile
        Inherits CacheFileInformation

#Region "MEMBERS"
        Private _cachedUntil As DateTime
        Private _data As Object
#End Region
#Region "PROPERTIES"
        Public ReadOnly Property HasCacheExpired As Boolean
            Get
                Return HasCacheExpiredInternal()
            End Get
        End Property

        Public ReadOnly Property IsCacheValid As Boolean
            Get
                Return IsCacheValidInternal()
            End Get
        End Property

        Public Property CachedUntil As DateTime
            Get
                Return _cachedUntil
            End Get
            Set(ByVal value As DateTime)
                If _cachedUntil = value Then Return
                _cachedUntil = value
            End Set
        End Property

        Public Property Data As Object
            Get
                Return _data
            End Get
            Set(ByVal value As Object)
                ' Object.Equals decides whether to replace the value, so assigning an equal but
                ' distinct object keeps the old reference.
                If Not Object.Equals(_data, value) Then _data = value
            End Set
        End Property

        Public Function ShouldSerializeCachedUntil() As Boolean
            ' An unset deadline is DateTime.MinValue, which is what Nothing converts to.
            ' Serializers that honour ShouldSerialize methods then leave it out.
            Return _cachedUntil <> Nothing
        End Function

#End Region
#Region "CONSTRUCTORS"
        ''' <summary>
        ''' Sets no deadline, so a Time-type file built this way reports expired until
        ''' SetCachedUntil runs.
        ''' </summary>
        Public Sub New()
        End Sub

        Public Sub New(ByVal cfi As CacheFileInformation,
                       ByVal data As Object)
            MyBase.New(cfi.FullPath,
                   cfi.Groups,
                       cfi.CacheExpirationType,
                       cfi.CacheType,
                   cfi.DataTypeId,
                       cfi.DataSubTypeIds,
                       cfi.CacheTime,
                       cfi.Description)

            _data = data
            SetCachedUntil()
        End Sub

#End Region
#Region "METHODS"
#Region "PUBLIC"
        Public Sub SetCachedUntil()
            If _cacheExpirationType = ExpirationEnums.Time Then
                ' Adds the cache time to local time: called at 12:00 with a ten-minute cache time,
                ' the deadline becomes 12:10. Other expiration types keep their previous deadline.
                _cachedUntil = DateTime.Now + _cacheTime
            End If
        End Sub

#End Region
#Region "PRIVATE"
        Private Function IsCacheValidInternal() As Boolean
            Return Not HasCacheExpiredInternal()
        End Function

        Private Function HasCacheExpiredInternal() As Boolean
            If _cacheExpirationType = ExpirationEnums.Time Then
                If _cachedUntil = Nothing Then
                    Return True
                Else
                    Return DateTime.Now > _cachedUntil
                End If
            Else
                Return False
            End If
        End Function
#End Region
#End Region
    End Class
#End Region
End Namespace
