' Generic wrapper around one CREST reply: it deserializes the JSON body into T and keeps metadata
' beside it, namely server time, cache status and lifetime, content type and a deprecated flag.
' Parse failures do not escape; they are caught and added to Errors as SystemError entries, so
' callers check Errors and ResponseData instead of catching. Cache expiry is computed from the
' local clock when the metadata is set.
Imports System.Collections.Generic
Imports Newtonsoft.Json

Namespace Crest
    <Serializable()> _
    Public Class CrestResponse(Of T As {New, CrestEntity})
        ''' <summary>
        ''' These fields are Friend, so other code in the assembly can set the response type, error
        ''' list and source directly, while callers see only read-only properties.
        ''' </summary>
        Friend _ResponseType As EveOnline.Enums.ResponseTypes
        Friend _ErrorList As List(Of EveOnline.ErrorEntities.ErrorEntity)
        Protected _responseData As T
        Private _deprecatedResponseVersion As Boolean
        Private _serverTime As Date
        Private _cacheStatus As String
        Private _cacheLength As TimeSpan
        Private _cachedUntil As Date
        Private _contentType As String
        Friend _Source As EveOnline.Enums.ResponseSource
        Public ReadOnly Property ResponseType() As EveOnline.Enums.ResponseTypes
            Get
                Return _ResponseType
            End Get
        End Property
        Public ReadOnly Property Errors() As List(Of EveOnline.ErrorEntities.ErrorEntity)
            Get
                Return _ErrorList
            End Get
        End Property
        Public ReadOnly Property ResponseData() As T
            Get
                Return _responseData
            End Get
        End Property
        Public ReadOnly Property DeprecatedResponseVersion() As Boolean
            Get
                Return _deprecatedResponseVersion
            End Get
        End Property
        Public ReadOnly Property ServerTime() As Date
            Get
                Return _serverTime
            End Get
        End Property
        Public ReadOnly Property CacheStatus() As String
            Get
                Return _cacheStatus
            End Get
        End Property
        Public ReadOnly Property CacheLength() As TimeSpan
            Get
                Return _cacheLength
            End Get
        End Property
        Public ReadOnly Property CachedUntil() As Date
            Get
                Return _cachedUntil
            End Get
        End Property
        ''' <summary>
        ''' Nothing for a Date is Date.MinValue, so a response whose cache time was never set counts
        ''' as expired; otherwise it expires once the local clock passes CachedUntil. Example: a
        ''' 300-second length set at 12:00:00 expires after 12:05:00.
        ''' </summary>
        Public ReadOnly Property CacheExpired() As Boolean
            Get
                If _cachedUntil <> Nothing Then
                    Return Date.Now > _cachedUntil
                Else
                    Return True
                End If
            End Get
        End Property
        Public ReadOnly Property ContentType() As String
            Get
                Return _contentType
            End Get
        End Property
        Public ReadOnly Property Source() As EveOnline.Enums.ResponseSource
            Get
                Return _Source
            End Get
        End Property

        Public Sub New()
            _ResponseType = EveOnline.Enums.ResponseTypes.Crest
            _ErrorList = New List(Of EveOnline.ErrorEntities.ErrorEntity)
        End Sub
        ''' <summary>
        ''' Takes the caller's list object itself as Errors, so the two share one list, and
        ''' ResponseData stays Nothing.
        ''' </summary>
        Public Sub New(ByVal errorList As List(Of EveOnline.ErrorEntities.ErrorEntity))
            _ResponseType = EveOnline.Enums.ResponseTypes.Crest
            _ErrorList = New List(Of EveOnline.ErrorEntities.ErrorEntity)
            _ErrorList = errorList

        End Sub
        ''' <summary>
        ''' Only the body is parsed; the cache fields keep their defaults, so CacheExpired reports
        ''' True.
        ''' </summary>
        Public Sub New(ByVal jsonData As String)
            _ResponseType = EveOnline.Enums.ResponseTypes.Crest
            _ErrorList = New List(Of EveOnline.ErrorEntities.ErrorEntity)
            Parse(jsonData)

        End Sub
        Public Sub New(ByVal jsonData As String, ByVal deprecated As Boolean, ByVal serverTime As DateTime, ByVal cacheStatus As String, ByVal cacheLength As Integer, ByVal contentType As String)
            _ResponseType = EveOnline.Enums.ResponseTypes.Crest
            _ErrorList = New List(Of EveOnline.ErrorEntities.ErrorEntity)
            _deprecatedResponseVersion = deprecated
            _serverTime = serverTime
            _cacheStatus = cacheStatus
            _contentType = contentType
            ' cacheLength is in seconds, so 3600 gives one hour; CachedUntil is anchored to the
            ' local clock at construction, not to serverTime.
            _cacheLength = New TimeSpan(0, 0, cacheLength)
            _cachedUntil = Date.Now + New TimeSpan(0, 0, cacheLength)
            ' A deprecated response keeps its metadata but skips deserialization, leaving
            ' ResponseData as Nothing.
            If deprecated = False Then
                Parse(jsonData)
            End If
        End Sub

        ''' <summary>
        ''' The argument must actually be a List(Of ErrorEntity), because CType here is a reference
        ''' cast and any other IEnumerable throws InvalidCastException; the list replaces the
        ''' current Errors instead of being appended.
        ''' </summary>
        Friend Overridable Sub CreateErrorResponse(ByVal errorList As IEnumerable(Of EveOnline.ErrorEntities.ErrorEntity))
            _ErrorList = CType(errorList, List(Of EveOnline.ErrorEntities.ErrorEntity))
        End Sub
        ''' <summary>
        ''' Sets the same metadata as the full constructor, so an error response still reports cache
        ''' timing and server time.
        ''' </summary>
        Friend Overridable Sub CreateErrorResponse(ByVal errorList As IEnumerable(Of EveOnline.ErrorEntities.ErrorEntity), ByVal deprecated As Boolean, ByVal sTime As DateTime, ByVal cStatus As String, ByVal cLength As Integer, ByVal contType As String)
            _deprecatedResponseVersion = deprecated
            _serverTime = sTime
            _cacheStatus = cStatus
            _contentType = contType
            _cacheLength = New TimeSpan(0, 0, cLength)
            _cachedUntil = Date.Now + New TimeSpan(0, 0, cLength)
            _ErrorList = CType(errorList, List(Of EveOnline.ErrorEntities.ErrorEntity))
        End Sub

        ''' <summary>
        ''' Metadata is set before deserialization, so it survives a bad body; any exception inside
        ''' the Try adds a SystemError with its message to Errors instead of propagating.
        ''' </summary>
        Friend Sub Parse(ByVal jsonData As String, ByVal deprecated As Boolean, ByVal sTime As Date, ByVal cStatus As String, ByVal cLength As Integer, ByVal contType As String)
            Try
                _deprecatedResponseVersion = deprecated
                _serverTime = sTime
                _cacheStatus = cStatus
                _contentType = contType
                _cacheLength = New TimeSpan(0, 0, cLength)
                _cachedUntil = Date.Now + New TimeSpan(0, 0, cLength)
                If deprecated = False Then
                    ' Json.NET matches payload keys to the DataMember names on T's members.
                    _responseData = JsonConvert.DeserializeObject(Of T)(jsonData)
                End If
            Catch ex As Exception
                _ErrorList.Add(New EveOnline.ErrorEntities.SystemError(1, ex.Message))
            End Try

        End Sub
        ''' <summary>
        ''' A body-only parse: on failure, ResponseData keeps its previous value and one SystemError
        ''' is added.
        ''' </summary>
        Friend Sub Parse(ByVal jsonData As String)
            Try
                _responseData = JsonConvert.DeserializeObject(Of T)(jsonData)
            Catch ex As Exception
                _ErrorList.Add(New EveOnline.ErrorEntities.SystemError(1, ex.Message))
            End Try

        End Sub
        ''' <summary>
        ''' Example: a CrestRoot body with no errors gives "DataType: Root - Errors: 0"; without
        ''' data, only the error count is shown.
        ''' </summary>
        Public Overrides Function ToString() As String
            If _responseData IsNot Nothing Then
                Return String.Format("DataType: {0} - Errors: {1}", _responseData.CrestEntityType.ToString, _ErrorList.Count.ToString)
            Else
                Return String.Format("Errors: {0}", _ErrorList.Count.ToString)
            End If

        End Function
    End Class
End Namespace
