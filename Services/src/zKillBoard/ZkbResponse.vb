Imports Newtonsoft.Json
Imports Services.EveOnline.DataEntities
Imports Services.EveOnline.Enums
Namespace zKillBoard
#Region "ZkbResponse"
    ''' <summary>
    ''' Wraps the response-data of zKb. Only a subset of properties is available.
    ''' </summary>
    <Serializable()>
    Public Class ZkbResponse(Of T As {New, DataEntity})
        Inherits Services.EveOnline.Responses.ResponseBase(Of T)

#Region "Properties"
        ''' <summary>
        ''' Both counts are taken as given by the constructor; nothing in this class compares them
        ''' or enforces the limit.
        ''' </summary>
        Protected _requestCount As UInteger

        ''' <summary>
        ''' The current request count. This indicates what limit you're currently reached.
        ''' </summary>
        Public ReadOnly Property RequestCount As UInteger
            Get
                Return _requestCount
            End Get
        End Property

        Protected _maxRequestCount As UInteger

        ''' <summary>
        ''' The maximum of requests that you are allowed to process.
        ''' </summary>
        Public ReadOnly Property MaxRequestCount As UInteger
            Get
                Return _maxRequestCount
            End Get
        End Property

#End Region

        ''' <summary>
        ''' Both counts stay 0 on this path.
        ''' </summary>
        Public Sub New()
        End Sub

        ''' <summary>
        ''' Creates a new result wrapper.
        ''' </summary>
        ''' <param name="jsonData">The json-data which is contained in this response.</param>
        ''' <param name="cachedUntil">The point in time to what the response is cached.</param>
        ''' <param name="requests">The requests count.</param>
        ''' <param name="maxRequests">The maximum allowed requests.</param>
        Public Sub New(jsonData As String, cachedUntil As DateTime, requests As UInteger, maxRequests As UInteger)
            MyBase.New(EveOnline.Enums.ResponseTypes.ZKillBoard)
            ' Parse runs before the cache time and counts are set. Because it does not rethrow,
            ' those fields are filled even when parsing fails.
            Parse(jsonData)
            _cachedUntil = cachedUntil
            _requestCount = requests
            _maxRequestCount = maxRequests
        End Sub

        ''' <summary>
        ''' Creates a new result wrapper containing errors.
        ''' </summary>
        ''' <param name="errorList">A list of errors occured during the loadevent.</param>
        Public Sub New(errorList As List(Of Services.EveOnline.ErrorEntities.ErrorEntity))
            MyBase.New(EveOnline.Enums.ResponseTypes.ZKillBoard)
            ' No data is parsed on this path; the counts stay 0.
            _ErrorList = errorList
        End Sub

#Region "Methods"

        Friend Overrides Sub Parse(xmlHelper As EveOnline.Util.XmlHelper)
            Throw New NotImplementedException
        End Sub

        Friend Overloads Sub Parse(jsonData As String)
            Try
                _responseData = New T
                ' Any exception from creating or parsing the entity becomes a SystemError with
                ' code 1 instead of leaving the constructor. _responseData may then hold a partly
                ' filled entity.
                _responseData.Parse(jsonData)
            Catch ex As Exception
                _ErrorList.Add(New EveOnline.ErrorEntities.SystemError(1, ex.Message))
            End Try
        End Sub

        Public Overrides Function ToString() As String
            ' DataType is shown only when data exists. The cache time uses the current thread's
            ' culture, so the text differs by locale.
            If _responseData IsNot Nothing Then
                Return String.Format("DataType: {2} - Errors: {0} - cachedUntil: {1}", _ErrorList.Count.ToString, _cachedUntil.ToString(Threading.Thread.CurrentThread.CurrentCulture), _responseData.DataEntityType.ToString)
            Else
                Return String.Format("Errors: {0} - cachedUntil: {1}", _ErrorList.Count.ToString, _cachedUntil.ToString(Threading.Thread.CurrentThread.CurrentCulture))
            End If
        End Function

#End Region

    End Class
#End Region
End Namespace
