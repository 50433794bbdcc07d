' Linked entity that also carries a "name"; its ToString returns only the name, or empty text when
' the name is Nothing, in place of the base class's id-and-href text.
Imports System.Runtime.Serialization

Namespace Crest.CrestModels
    <DataContract()>
    <Serializable()>
    Public Class CrestNamedEntity
        Inherits CrestLinkedEntity

        Private _name As String
        <DataMember(Name:="name")>
        Public Property Name() As String
            Get
                Return _name
            End Get
            Friend Set(ByVal value As String)
                _name = value
            End Set
        End Property

        Public Overrides Function ToString() As String
            Return String.Format("{0}", _name)
        End Function
    End Class
End Namespace
