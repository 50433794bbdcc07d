' Base for CREST references that carry a numeric "id" and an "href". It exposes the href both as
' text and as a parsed Uri; CrestNamedEntity extends it with a name.
Imports System.Runtime.Serialization

Namespace Crest.CrestModels
    <DataContract()>
    <Serializable()>
    Public Class CrestLinkedEntity
        Private _id As Integer
        <DataMember(Name:="id")>
        Public Property Id() As Integer
            Get
                Return _id
            End Get
            Friend Set(ByVal value As Integer)
                _id = value
            End Set
        End Property

        Private _hyperLink As String
        <DataMember(Name:="href")>
        Public Property HyperLink() As String
            Get
                Return _hyperLink
            End Get
            Friend Set(ByVal value As String)
                _hyperLink = value
            End Set
        End Property

        Public ReadOnly Property Uri() As Uri
            Get
                ' Same rule as CrestHyperLink.Uri: a blank href gives Nothing; otherwise the text
                ' must be an absolute URI, or the constructor throws.
                If String.IsNullOrWhiteSpace(_hyperLink) Then
                    Return Nothing
                End If
                Return New Uri(_hyperLink)
            End Get
        End Property

        ''' <summary>
        ''' Example: Id 7 gives "7: " followed by the href text; the href is dereferenced through
        ''' ToString, so it must be set.
        ''' </summary>
        Public Overrides Function ToString() As String
            Return String.Format("{0}: {1}", _id, _hyperLink.ToString)
        End Function
    End Class
End Namespace
