Imports System.Xml.Serialization

Namespace Core.Entities.NigsEntities
    ''' <summary>
    ''' RetrievalTime is not serialized, so after loading it holds the default DateTime.
    ''' </summary>
    <Serializable()> Public Class KnownName

#Region "Public properties"
        Public Property CharacterName As String
        Public Property CharacterId As Long
        Public Property ExcludeFromExpiration As Boolean
        Public Property IsValid As Boolean
        Public Property Ignore As Boolean
        <XmlIgnore()> Public Property RetrievalTime As DateTime
#End Region

#Region "Constructors and initializers"
        ''' <summary>
        ''' XmlSerializer needs a public parameterless constructor to create instances when loading,
        ''' so this empty one must stay even though it sets nothing.
        ''' </summary>
        Public Sub New()

        End Sub
#End Region

        ''' <summary>
        ''' Shows only the character name, and a null CharacterName formats as an empty string.
        ''' </summary>
        Public Overrides Function ToString() As String
            Return String.Format("{0}", CharacterName)
        End Function
    End Class
End Namespace
