' Abstract base for deserialized CREST entities: it records the entity kind, which each subclass
' constructor fixes and which stays read-only afterwards, so a response can report its data type.
Imports System.Runtime.Serialization

Namespace Crest
    <DataContract()>
    <Serializable()>
    Public MustInherit Class CrestEntity
        Protected _crestEntityType As Enums.CrestEntityTypes
        Public ReadOnly Property CrestEntityType() As Enums.CrestEntityTypes
            Get
                Return _crestEntityType
            End Get
        End Property
        Public Sub New(ByVal ceType As Enums.CrestEntityTypes)
            _crestEntityType = ceType
        End Sub
    End Class
End Namespace
