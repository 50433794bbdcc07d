' Error entity for a CREST failure body that maps the "message", "key", "exceptionType" and
' "refID" keys. Because it derives from ErrorEntity, it can sit in a response's error list beside
' other error kinds such as SystemError; the constructor tags it as CrestError.
Imports System.Runtime.Serialization
Imports Services.EveOnline.Enums
Imports Services.EveOnline.ErrorEntities

Namespace Crest.CrestModels
    <DataContract()>
    <Serializable()>
    Public Class CrestError
        Inherits ErrorEntity

        ''' <summary>
        ''' Unlike the model classes, every property here has a public setter, so callers can also
        ''' build or edit an error by hand.
        ''' </summary>
        Private _message As String
        <DataMember(Name:="message")>
        Public Property Message() As String
            Get
                Return _message
            End Get
            Set(ByVal value As String)
                _message = value
            End Set
        End Property

        Private _key As String
        <DataMember(Name:="key")>
        Public Property Key() As String
            Get
                Return _key
            End Get
            Set(ByVal value As String)
                _key = value
            End Set
        End Property

        Private _exceptionType As String
        <DataMember(Name:="exceptionType")>
        Public Property ExceptionType() As String
            Get
                Return _exceptionType
            End Get
            Set(ByVal value As String)
                _exceptionType = value
            End Set
        End Property

        Private _refId As String
        <DataMember(Name:="refID")>
        Public Property RefId() As String
            Get
                Return _refId
            End Get
            Set(ByVal value As String)
                _refId = value
            End Set
        End Property

        Public Sub New()
            MyBase.New(ErrorEntityTypes.CrestError)
        End Sub

        ''' <summary>
        ''' Example: exceptionType "X", key "K" and message "M" give "X: K - M"; any value that is
        ''' Nothing renders as empty text.
        ''' </summary>
        Public Overrides Function ToString() As String
            Return String.Format("{0}: {1} - {2}", _exceptionType, _key, _message)
        End Function
    End Class
End Namespace
