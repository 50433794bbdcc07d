' Collection of industry system entries: the payload's "items" array binds to SolarSystems, one
' CrestIndustrySystem per element, while the inherited counts describe paging; the constructor
' tags the entity as IndustrySystems.
Imports System.Runtime.Serialization

Namespace Crest.CrestModels.CrestEntityModels
    <DataContract()>
    <Serializable()>
    Public Class CrestIndustrySystems
        Inherits CrestCollection

        Protected _solarSystems As List(Of CrestIndustrySystem)
        <DataMember(Name:="items")>
        Public Property SolarSystems() As List(Of CrestIndustrySystem)
            Get
                Return _solarSystems
            End Get
            Friend Set(ByVal value As List(Of CrestIndustrySystem))
                _solarSystems = value
            End Set
        End Property

        Public Sub New()
            MyBase.New(Enums.CrestEntityTypes.IndustrySystems)
        End Sub
    End Class
End Namespace
