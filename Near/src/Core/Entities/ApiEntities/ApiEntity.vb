' Serves as the abstract, serializable base for API-backed entities. It holds a display name, an
' entity type, an API key type, an endpoint, key info and an id. The full constructor sets four of
' these and leaves key info and id for derived classes to assign.
Imports System.Xml.Serialization
Imports Near.Core.Entities.ApiEntities.Enums
Imports Services.EveOnline.EndPoints
Imports Services.EveOnline.DataEntities.Account
Imports Talmedor.Util

Namespace Core.Entities.ApiEntities

<Serializable>
Public MustInherit Class ApiEntity
    Inherits NotifyPropertyChangedExtObject

    ''' <summary>
    ''' Read-only, so only this class's constructors can assign it; the parameterless constructor
    ''' leaves it Nothing.
    ''' </summary>
    Protected ReadOnly _Name As String
    Protected _EntityType As EntityTypes
    Protected ReadOnly _ApiEndPoint As ApiEndPoint
    ''' <summary>
    ''' Neither constructor sets this field or _Id, so they stay Nothing and 0 until a derived class
    ''' assigns them.
    ''' </summary>
    Protected _ApiKeyInfo As ApiKeyInfo
    Protected _Id As Integer
    Protected _ApiKeyType As ApiKeyTypes

    <XmlAttribute>
    Public ReadOnly Property Name As String
        Get
            Return Me._Name
        End Get
    End Property

    <XmlIgnore>
    Public ReadOnly Property EntityType As EntityTypes
        Get
            Return Me._EntityType
        End Get
    End Property

    Public ReadOnly Property EndPoint As ApiEndPoint
        Get
            Return Me._ApiEndPoint
        End Get
    End Property

    Public ReadOnly Property KeyInfo As ApiKeyInfo
        Get
            Return Me._ApiKeyInfo
        End Get
    End Property

    Public ReadOnly Property Id As Integer
        Get
            Return Me._Id
        End Get
    End Property

    Public ReadOnly Property ApiKeyType As ApiKeyTypes
        Get
            Return Me._ApiKeyType
        End Get
    End Property

    ''' <summary>
    ''' Leaves every field at its default value.
    ''' </summary>
    Public Sub New()

    End Sub

    Public Sub New(ByVal endpoint As ApiEndPoint, ByVal entityName As String, ByVal entityType As EntityTypes, ByVal apiKeyType As ApiKeyTypes)

        Me._Name = entityName
        Me._EntityType = entityType
        Me._ApiEndPoint = endpoint
        Me._ApiKeyType = apiKeyType

    End Sub

    ''' <summary>
    ''' Returns the name, so any list that shows the entity displays it by name.
    ''' </summary>
    Public Overrides Function ToString() As String
        Return $"{Name}"
    End Function
End Class
End Namespace
