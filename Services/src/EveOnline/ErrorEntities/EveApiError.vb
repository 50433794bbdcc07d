' Error entities for each failure source, all built on ErrorEntity and each passing its own
' ErrorEntityTypes value to the base. EveApiError reads its code, message and cache expiry from
' the API's error XML. SystemError maps a numeric code to a fixed message and can carry an extra
' inner message. EveCentralError and ImageError only wrap a given message. Every ToString returns
' the stored message.
Imports Services.EveOnline.Util
Imports Services.EveOnline.Util.Enums
Imports Services.EveOnline.Enums

Namespace EveOnline.ErrorEntities

    <Serializable()>
    Public Class EveApiError
        Inherits ErrorEntity
        ''' <summary>
        ''' Holds the expiry on the local clock, not the server's, so it can be compared with
        ''' DateTime.Now directly.
        ''' </summary>
        Private ReadOnly _cachedUntil As DateTime
        Private ReadOnly _version As Double

        Public ReadOnly Property CachedUntil As DateTime
            Get
                Return _cachedUntil
            End Get
        End Property

        Public ReadOnly Property Version As Double
            Get
                Return _version
            End Get
        End Property

        Public Sub New(xmlData As String)
            MyBase.New(ErrorEntityTypes.EveApiError)
            Dim xmlHelper = New XmlHelper(xmlData)

            _version = xmlHelper.ParseToValue(Of Double)("version", XmlEntities.Attribute, Nothing)

            Dim currentTime As DateTime = xmlHelper.ParseToValue(Of DateTime)("currentTime", XmlEntities.Element, Nothing)
            Dim serverCachedUntil As DateTime = xmlHelper.ParseToValue(Of DateTime)("cachedUntil", XmlEntities.Element, Nothing)
            ' Offset between the local clock and the server's reported current time.
            Dim timeDif As TimeSpan = DateTime.Now - currentTime

            ' For example, server current time 12:00, server cachedUntil 12:30 and local now 12:05
            ' give an offset of 5 minutes, so the local expiry is 12:35.
            _cachedUntil = serverCachedUntil + timeDif
            ' The code is read from the "code" attribute of the error element, while the next line
            ' reads the element's text as the message.
            _errorId = xmlHelper.ParseToValue(Of Integer)("error", XmlEntities.Attribute, "code")
            _errorMessage = xmlHelper.ParseToValue(Of String)("error", XmlEntities.Element, Nothing)
        End Sub

        Public Overrides Function ToString() As String
            Return String.Format("{0}", _errorMessage)
        End Function
    End Class

    <Serializable()>
    Public Class EveCentralError
        Inherits ErrorEntity
        Public Sub New(ByVal errorMessage As String)
            MyBase.New(ErrorEntityTypes.EveCentralError)
            _errorMessage = errorMessage
        End Sub

        Public Overrides Function ToString() As String
            Return String.Format("{0}", _errorMessage)
        End Function
    End Class

    <Serializable()>
    Public Class ImageError
        Inherits ErrorEntity
        Public Sub New(ByVal errorMessage As String)
            MyBase.New(ErrorEntityTypes.ImageError)
            _errorMessage = errorMessage
        End Sub

        Public Overrides Function ToString() As String
            Return String.Format("{0}", _errorMessage)
        End Function
    End Class

    <Serializable()>
    Public Class SystemError
        Inherits ErrorEntity
        ''' <summary>
        ''' The ids passed to SystemError index this table. Callers use 1 for an XML parse failure
        ''' and 9 for a file access failure.
        ''' </summary>
        Private ReadOnly _errorTable As New Dictionary(Of Integer, String) From
           {
               {1, "Something went wrong trying to parse the response xml data."},
               {2, "Something went wrong trying to parse the error response xml data."},
               {3, "Couldn't get a response from the server -- make sure you have an internet connection."},
               {4, "Couldn't read the error response from the server."},
               {5, "Xml response is invalid."},
               {6, "Response parse error."},
               {7, "A caching error occurred."},
               {8, "Server communication error."},
               {9, "File access error."},
               {10, "Type not implemented."},
               {11, "Requested resource has been deprecated."},
               {12, "Couldn't create a uri for the requested type."}}
        Private ReadOnly _innerErrorMessage As String

        Public ReadOnly Property InnerErrorMessage As String
            Get
                Return _innerErrorMessage
            End Get
        End Property

        Public Sub New(ByVal errorId As Integer)
            MyBase.New(ErrorEntityTypes.SystemError)
            ' For an id outside 1 to 12, TryGetValue sets _errorMessage to Nothing, so ToString
            ' yields an empty message.
            _errorTable.TryGetValue(errorId, _errorMessage)
            _errorId = errorId
        End Sub

        Public Sub New(ByVal errorId As Integer, ByVal innerErrMsg As String)
            ' Chains to the single-argument constructor so the message lookup and the id are set
            ' before the inner message is stored.
            Me.New(errorId)
            _innerErrorMessage = innerErrMsg
        End Sub

        Public Overrides Function ToString() As String
            ' The inner message is appended only when the two-argument constructor supplied one.
            If _innerErrorMessage IsNot Nothing Then
                Return String.Format("{0} - inner msg: {1}", _errorMessage, _innerErrorMessage)
            End If

            Return String.Format("{0}", _errorMessage)
        End Function
    End Class

End Namespace
