' Wraps an EveCentral market-stat reply around a payload entity of type T. Parse reads the version
' attribute and stamps the cache time with the local clock. It then creates a T and lets it parse
' from the same helper, and any exception becomes a SystemError with code 1 instead of escaping.
Imports Services.EveOnline.DataEntities
Imports Services.EveOnline.Enums
Imports Services.EveOnline.ErrorEntities
Imports Services.EveOnline.Responses
Imports Services.EveOnline.Util
Imports Services.EveOnline.Util.Enums

Namespace EveCentral
<Serializable>
Public Class EveCentralResponse(Of T As {New, DataEntity})
    Inherits ResponseBase(Of T)
#Region "Ctors"
    Sub New()

    End Sub
    Sub New(xmlData As String)
        MyBase.New(ResponseTypes.EveCentralMarketStat)
        Parse(xmlData)
    End Sub
    ''' <summary>
    ''' Builds a failed response straight from errors, with no XML and no payload, so ToString takes
    ''' the errors-only branch.
    ''' </summary>
    Sub New(errorList As List(Of ErrorEntity))
        MyBase.New(ResponseTypes.EveCentralMarketStat)
        _ErrorList = errorList
    End Sub
#End Region
    Public Overrides Function ToString() As String
        If _responseData IsNot Nothing Then
            Return String.Format("DataType: {2} - Errors: {0} - cachedUntil: {1}",
                                 _ErrorList.Count.ToString, _cachedUntil.ToString(Threading.Thread.CurrentThread.CurrentCulture), _responseData.DataEntityType.ToString)
        Else
            Return String.Format("Errors: {0} - cachedUntil: {1}", _ErrorList.Count.ToString, _cachedUntil.ToString(Threading.Thread.CurrentThread.CurrentCulture))
        End If
    End Function

    Friend Overrides Sub Parse(xmlHelper As XmlHelper)
        Try
            _version = xmlHelper.ParseToValue(Of Double)("version", XmlEntities.Attribute)
            _cachedUntil = Date.Now
            ' If T.Parse throws, the partly filled T stays set, so ToString still shows its type
            ' beside the error.
            _responseData = New T
            _responseData.Parse(xmlHelper)
        Catch ex As Exception
            _ErrorList.Add(New SystemError(1, ex.Message))
        End Try
    End Sub
End Class
End Namespace
