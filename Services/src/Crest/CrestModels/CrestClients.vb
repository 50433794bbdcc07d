' Models the "clients" object of the root payload: two hyperlinks, one under the "dust" key and
' one under "eve", each mapped by its DataMember name.
Imports System.Runtime.Serialization

Namespace Crest.CrestModels
    <DataContract()>
    <Serializable()>
    Public Class CrestClients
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

    End Class
End Namespace
