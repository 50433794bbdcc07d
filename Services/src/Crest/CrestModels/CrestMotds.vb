' Models the root's "motd" object: three message-of-the-day hyperlinks under the "dust", "eve" and
' "server" keys, each stays Nothing when its key is absent.
Imports System.Runtime.Serialization

Namespace Crest.CrestModels
    <DataContract()>
    <Serializable()>
    Public Class CrestMotds

        Private _dust As CrestHyperLink
        <DataMember(Name:="dust")>
        Public Property Dust() As CrestHyperLink
            Get
                Return _dust
            End Get
            Friend Set(ByVal value As CrestHyperLink)
                _dust = value
            End Set
        End Property

        Private _eve As CrestHyperLink
        <DataMember(Name:="eve")>
        Public Property Eve() As CrestHyperLink
            Get
                Return _eve
            End Get
            Friend Set(ByVal value As CrestHyperLink)
                _eve = value
            End Set
        End Property

        Private _server As CrestHyperLink
        <DataMember(Name:="server")>
        Public Property Server() As CrestHyperLink
            Get
                Return _server
            End Get
            Friend Set(ByVal value As CrestHyperLink)
                _server = value
            End Set
        End Property

        ''' <summary>
        ''' Only the eve link is shown. String.Format calls CrestHyperLink.ToString, so the result
        ''' is "Eve motd: " plus the href, or just that prefix when eve is Nothing.
        ''' </summary>
        Public Overrides Function ToString() As String
            Return String.Format("Eve motd: {0}", _eve)
        End Function
    End Class
End Namespace
