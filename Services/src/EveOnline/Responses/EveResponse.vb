Imports System.Threading
Imports Services.EveOnline.Base
Imports Services.EveOnline.ErrorEntities
Imports Services.EveOnline.Interfaces
Imports Services.EveOnline.DataEntities
Imports Services.EveOnline.Enums
Imports Services.EveOnline.Util
Imports Services.EveOnline.Util.Enums

Namespace EveOnline.Responses

    <Serializable()>
    Public Class EveResponse(Of T As {DataEntity, New})
        Inherits ResponseBase(Of T)

        ''' <summary>
        '''     Initializes a new instance of the <see cref="EveResponse(Of T)" /> class.
        ''' </summary>
        Public Sub New()
        End Sub

        ''' <summary>
        '''     Initializes a new instance of the <see cref="EveResponse(Of T)" /> class.
        ''' </summary>
        ''' <param name="xmlData">The raw xml data.</param>
        Public Sub New(ByVal xmlData As String)
            MyBase.New(ResponseTypes.EveApi)
            ' This goes through ResponseBase.Parse(String), which wraps the text in an XmlHelper
            ' and calls the override below.
            Parse(xmlData)
        End Sub

        ''' <summary>
        '''     Initializes a new instance of the <see cref="EveResponse(Of T)" /> class.
        ''' </summary>
        ''' <param name="errorList">The error List.</param>
        Public Sub New(errorList As List(Of ErrorEntity))
            MyBase.New(ResponseTypes.EveApi)
            ' Replaces the list made by the base constructor with the caller's own list. If that
            ' list is Nothing, Errors returns Nothing and ToString throws.
            _ErrorList = errorList
        End Sub

        ''' <summary>
        '''     Print some helpful information about the response.
        ''' </summary>
        ''' <returns>System.String.</returns>
        Public Overrides Function ToString() As String
            If _responseData IsNot Nothing Then
                Return _
                    String.Format("DataType: {2} - Errors: {0} - cachedUntil: {1}", _ErrorList.Count.ToString(),
                                  _cachedUntil.ToString(Thread.CurrentThread.CurrentCulture),
                                  _responseData.DataEntityType.ToString())
            End If

            Return _
                String.Format("Errors: {0} - cachedUntil: {1}", _ErrorList.Count.ToString(),
                              _cachedUntil.ToString(Thread.CurrentThread.CurrentCulture))
        End Function

        ''' <summary>
        '''     Parses the response xml.
        ''' </summary>
        Friend Overrides Sub Parse(xmlHelper As XmlHelper)
            Try
                _version = xmlHelper.ParseToValue(Of Double)("version", XmlEntities.Attribute, Nothing)

                Dim currentTime As DateTime = xmlHelper.ParseToValue(Of DateTime)("currentTime", XmlEntities.Element, Nothing)
                Dim serverCachedUntil As DateTime = xmlHelper.ParseToValue(Of DateTime)("cachedUntil", XmlEntities.Element, Nothing)
                ' Same local-clock shift as EveApiError, so CacheExpired can compare against
                ' DateTime.Now.
                Dim timeDif As TimeSpan = DateTime.Now - currentTime

                _cachedUntil = serverCachedUntil + timeDif
                ' The entity is assigned before its own Parse runs. A failure inside it leaves
                ' partly filled data, while a failure earlier leaves ResponseData Nothing.
                _responseData = New T
                _responseData.Parse(xmlHelper)
            Catch ex As Exception
                ' Every exception ends up as SystemError 1 with its text as the inner message;
                ' none is rethrown.
                _ErrorList.Add(New SystemError(1, ex.Message))
            End Try
        End Sub

    End Class

End Namespace
