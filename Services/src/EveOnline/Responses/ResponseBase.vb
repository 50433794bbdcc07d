Imports System.Xml.Linq
Imports Services.EveOnline.Base
Imports Services.EveOnline.ErrorEntities
Imports Services.EveOnline.Interfaces
Imports Services.EveOnline.DataEntities
Imports Services.EveOnline.Enums
Imports Services.EveOnline.Util

Namespace EveOnline.Responses

    ''' <summary>
    '''     The ResponseBase(Of T) class.
    ''' </summary>
    ''' <typeparam name="T">The EveApi (or EveAppraisal) data entity type returned in the response data.</typeparam>
    <Serializable>
    Public MustInherit Class ResponseBase(Of T As {New, DataEntity})
        Friend _ResponseType As ResponseTypes
        Protected _cachedUntil As DateTime
        Friend _ErrorList As List(Of ErrorEntity)
        Friend _Source As ResponseSource
        Protected _version As Double
        Protected _responseData As T

        ''' <summary>
        '''     Parses the response xml.
        ''' </summary>
        Friend MustOverride Sub Parse(ByVal xmlHelper As XmlHelper)

        ''' <summary>
        '''     Gets the response type.
        ''' </summary>
        Public ReadOnly Property ResponseType As ResponseTypes
            Get
                Return _ResponseType
            End Get
        End Property

        ''' <summary>
        '''     Gets the local date and time after which the next request will fetch new data.
        ''' </summary>
        Public ReadOnly Property CachedUntil As DateTime
            Get
                Return _cachedUntil
            End Get
        End Property

        ''' <summary>
        '''     Gets a value indicating whether xml data is cached or returning un-cached data.
        ''' </summary>
        Public ReadOnly Property CacheExpired As Boolean
            Get
                ' A Nothing DateTime equals DateTime.MinValue, so a response whose expiry was
                ' never set counts as expired. The comparison uses local time, matching the shift
                ' applied while parsing.
                Return If(_cachedUntil <> Nothing, DateTime.Now > _cachedUntil, True)
            End Get
        End Property

        ''' <summary>
        '''     The list of errors that occurred trying to parse the xml response.
        ''' </summary>
        Public ReadOnly Property Errors As List(Of ErrorEntity)
            Get
                Return _ErrorList
            End Get
        End Property

        ''' <summary>
        '''     Gets the category of where the response was received from.
        ''' </summary>
        Public ReadOnly Property Source As ResponseSource
            Get
                Return _Source
            End Get
        End Property

        ''' <summary>
        '''     Gets the <see cref="DataEntity" /> version (Do you really care?).
        ''' </summary>
        Public ReadOnly Property Version As Double
            Get
                Return _version
            End Get
        End Property

        ''' <summary>
        '''     Get the <see cref="DataEntity" /> response data (Hint: this property will trip if no data was returned.
        ''' </summary>
        Public ReadOnly Property ResponseData() As T
            Get
                ' Nothing when no data was parsed.
                Return _responseData
            End Get
        End Property

        ''' <summary>
        ''' Leaves ResponseType at its default value.
        ''' </summary>
        Public Sub New()
            _ErrorList = New List(Of ErrorEntity)
        End Sub

        Public Sub New(ByVal type As ResponseTypes)
            _ErrorList = New List(Of ErrorEntity)
            _ResponseType = type
        End Sub

        Public Sub New(ByVal type As ResponseTypes, ByVal xmlData As String)
            Me.New(type)
            ' The override runs before the derived class's field initializers and constructor
            ' body, so it must not depend on state those set.
            Parse(xmlData)
        End Sub

        Public Sub New(ByVal type As ResponseTypes, ByVal xmlHelper As XmlHelper)
            Me.New(type)
            Parse(xmlHelper)
        End Sub

        Friend Overridable Sub Parse(ByVal xmlData As String)
            ' Both overloads wrap their input and dispatch to the MustOverride Parse(XmlHelper).
            Parse(New XmlHelper(xmlData))
        End Sub

        Friend Overridable Sub Parse(ByVal xElem As XElement)
            Parse(New XmlHelper(xElem))
        End Sub

        Friend Overridable Sub CreateErrorResponse(errorList As IEnumerable(Of ErrorEntity))
            ' The sequence must really be a List(Of ErrorEntity); anything else, such as an array
            ' or a LINQ query, makes CType throw InvalidCastException. The list is kept, not
            ' copied.
            _ErrorList = CType(errorList, List(Of ErrorEntity))
        End Sub


    End Class

End Namespace
