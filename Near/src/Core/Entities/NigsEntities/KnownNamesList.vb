' Holds a list of KnownName entries; the list starts as Nothing.
Namespace Core.Entities.NigsEntities
    <Serializable()> Public Class KnownNamesList
        Public Property KnownNames As List(Of KnownName)
        Public Sub New()

        End Sub
    End Class
End Namespace
