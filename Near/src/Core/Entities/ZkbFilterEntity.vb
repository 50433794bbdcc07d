' Describes one zKillboard filter entry, either a ship or structure type or a market group, and is
' shaped for XML serialization: EntityType is written as an attribute and zero ids are left out.
' Name picks the product type name or falls back to the market group name, and CompareTo uses it
' to sort ship and structure entries ahead of market groups, then alphabetically.
Imports System.Xml.Serialization
Imports Near.Core.Entities.Enums

Namespace Core.Entities.KillBoardEntities
    Public Class ZkbFilterEntity
        Implements IComparable(Of ZkbFilterEntity)

#Region "Private fields"
        Private _entityType As ZkbFilterEntityTypes
        Private _typeId As Long
        Private _productTypeName As String
        Private _marketGroupId As Long
        Private _marketGroupName As String
#End Region

#Region "Ordering"
        Public Function CompareTo(other As ZkbFilterEntity) As Integer Implements IComparable(Of ZkbFilterEntity).CompareTo
            ' Example: a MarketGroup compared with a Ship returns 1, so market groups go after
            ' ships and structures; two entries of the same kind, or a Ship against a Structure,
            ' fall through to the name comparison.
            If EntityType = ZkbFilterEntityTypes.MarketGroup AndAlso
                (other.EntityType = ZkbFilterEntityTypes.Ship OrElse other.EntityType = ZkbFilterEntityTypes.Structure) Then
                Return 1
            ElseIf (EntityType = ZkbFilterEntityTypes.Ship OrElse EntityType = ZkbFilterEntityTypes.Structure) AndAlso
                other.EntityType = ZkbFilterEntityTypes.MarketGroup Then
                Return -1
            Else
                ' VB string operators treat Nothing as an empty string, so two entries with no
                ' name compare as equal rather than throwing.
                If Name = other.Name Then
                    Return 0
                ElseIf Name > other.Name Then
                    Return 1
                ElseIf Name < other.Name Then
                    Return -1
                Else
                    Throw New NotSupportedException()
                End If
            End If
        End Function
#End Region

#Region "Public properties"
        ReadOnly Property Name As String
            Get
                ' A whitespace-only product type name counts as missing, so the market group name
                ' is used instead.
                If String.IsNullOrWhiteSpace(_productTypeName) Then
                    Return _marketGroupName
                Else
                    Return _productTypeName
                End If
            End Get
        End Property
        <XmlAttribute> Property EntityType As ZkbFilterEntityTypes
            Set(value As ZkbFilterEntityTypes)
                If Not value = _entityType Then
                    _entityType = value
                End If
            End Set
            Get
                Return _entityType
            End Get
        End Property
        Property TypeId As Long
            Set(value As Long)
                If Not value = _typeId Then
                    _typeId = value
                End If
            End Set
            Get
                Return _typeId
            End Get
        End Property
        ''' <summary>
        ''' XmlSerializer consults this ShouldSerialize method, so a TypeId of 0 is omitted from the
        ''' XML and reads back as the default 0.
        ''' </summary>
        Public Function ShouldSerializeTypeId() As Boolean
            Return Not _typeId = 0L
        End Function
        Property ProductTypeName As String
            Set(value As String)
                ' Because VB string equality treats Nothing and an empty string as equal,
                ' assigning "" over Nothing keeps Nothing.
                If Not _productTypeName = value Then
                    _productTypeName = value
                End If
            End Set
            Get
                Return _productTypeName
            End Get
        End Property
        Property MarketGroupId As Long
            Set(value As Long)
                If Not value = _marketGroupId Then
                    _marketGroupId = value
                End If
            End Set
            Get
                Return _marketGroupId
            End Get
        End Property
        Public Function ShouldSerializeMarketGroupId() As Boolean
            Return Not _marketGroupId = 0L
        End Function
        Property MarketGroupName As String
            Set(value As String)
                If Not _marketGroupName = value Then
                    _marketGroupName = value
                End If
            End Set
            Get
                Return _marketGroupName
            End Get
        End Property

#End Region

#Region "Constructors and Initializers"
        Public Overrides Function ToString() As String
            Return String.Format("{0}", Name)
        End Function
#End Region

    End Class
End Namespace
