' Models the root's "serviceStatus" object: one ServiceStatusTypes value each for dust, eve and
' server, read from the payload into the enum.
Imports System.Runtime.Serialization
Imports Services.Crest.Enums

Namespace Crest.CrestModels
    <DataContract()>
    <Serializable()>
    Public Class CrestServiceStatus
        ''' <summary>
        ''' An enum field, not a reference, so it never holds Nothing; it keeps the enum's default
        ''' when the key is absent.
        ''' </summary>
        Private _dust As ServiceStatusTypes
        <DataMember(Name:="dust")>
        Public Property Dust() As ServiceStatusTypes
            Get
                Return _dust
            End Get
            Friend Set(ByVal value As ServiceStatusTypes)
                _dust = value
            End Set
        End Property

        Private _eve As ServiceStatusTypes
        <DataMember(Name:="eve")>
        Public Property Eve() As ServiceStatusTypes
            Get
                Return _eve
            End Get
            Friend Set(ByVal value As ServiceStatusTypes)
                _eve = value
            End Set
        End Property

        Private _server As ServiceStatusTypes
        <DataMember(Name:="server")>
        Public Property Server() As ServiceStatusTypes
            Get
                Return _server
            End Get
            Friend Set(ByVal value As ServiceStatusTypes)
                _server = value
            End Set
        End Property

        ''' <summary>
        ''' Only the eve value appears; String.Format prints the enum member's name after "Eve
        ''' service status: ", and the server value is not shown.
        ''' </summary>
        Public Overrides Function ToString() As String
            Return String.Format("Eve service status: {0}", _eve)
        End Function
    End Class
End Namespace
