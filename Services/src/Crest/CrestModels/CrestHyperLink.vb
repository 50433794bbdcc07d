' Wraps one "href" value from a CREST payload, keeping the raw string and turning it into a Uri on
' demand.
Imports System.Runtime.Serialization

Namespace Crest.CrestModels
    <DataContract()>
    <Serializable()>
    Public Class CrestHyperLink
        Private _hyperLink As String
        <DataMember(Name:="href")>
        Public Property HyperLink() As String
            Get
                Return _hyperLink
            End Get
            Friend Set(ByVal value As String)
                If _hyperLink <> value Then
                    _hyperLink = value
                End If
            End Set
        End Property

        Public ReadOnly Property Uri() As Uri
            Get
                ' A href that is Nothing, empty or whitespace yields Nothing rather than an
                ' exception; any other text goes to the Uri constructor, which throws
                ' UriFormatException unless it is an absolute URI.
                If String.IsNullOrWhiteSpace(_hyperLink) Then
                    Return Nothing
                End If
                Return New Uri(_hyperLink)
            End Get
        End Property

        ''' <summary>
        ''' Returns the raw href, which is Nothing when the payload had no "href" key.
        ''' </summary>
        Public Overrides Function ToString() As String
            Return _hyperLink
        End Function
    End Class
End Namespace
