' Models the root's "industry" object: two hyperlinks under the "facilities" and "systems" keys.
' Either stays Nothing when the payload omits its key, so check for Nothing before reading its
' Uri.
Imports System.Runtime.Serialization

Namespace Crest.CrestModels
    <DataContract()>
    <Serializable()>
    Public Class CrestIndustry
        Private _facilities As CrestHyperLink
        <DataMember(Name:="facilities")>
        Public Property Facilities() As CrestHyperLink
            Get
                Return _facilities
            End Get
            Friend Set(ByVal value As CrestHyperLink)
                _facilities = value
            End Set
        End Property

        Private _systems As CrestHyperLink
        <DataMember(Name:="systems")>
        Public Property Systems() As CrestHyperLink
            Get
                Return _systems
            End Get
            Friend Set(ByVal value As CrestHyperLink)
                _systems = value
            End Set
        End Property

    End Class
End Namespace
