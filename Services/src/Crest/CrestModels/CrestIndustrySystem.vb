' One element of the industry systems list: the solar system as a named, linked entity, plus a
' list of cost indices, each tied to an activity id and name.
Imports System.Runtime.Serialization

Namespace Crest.CrestModels
    <DataContract()>
    <Serializable()>
    Public Class CrestIndustrySystem
        Private _solarSystem As CrestNamedEntity
        <DataMember(Name:="solarSystem")>
        Public Property SolarSystem() As CrestNamedEntity
            Get
                Return _solarSystem
            End Get
            Friend Set(ByVal value As CrestNamedEntity)
                _solarSystem = value
            End Set
        End Property

        Private _systemCostIndices As List(Of CrestSystemCostIndex)
        <DataMember(Name:="systemCostIndices")>
        Public Property SystemCostIndices() As List(Of CrestSystemCostIndex)
            Get
                Return _systemCostIndices
            End Get
            Friend Set(ByVal value As List(Of CrestSystemCostIndex))
                _systemCostIndices = value
            End Set
        End Property

        ''' <summary>
        ''' Shows only the system name and reads SolarSystem.Name directly, so SolarSystem must be
        ''' set before this is called.
        ''' </summary>
        Public Overrides Function ToString() As String
            Return String.Format("{0}", _solarSystem.Name)
        End Function
    End Class
End Namespace
