' Has the same shape as CharacterIds and also reads rows into CharacterNameId objects. Only the
' entity type tag, the field name and the ToString label differ.
Imports Services.EveOnline.DataEntities.Eve.EveSubClasses
Imports Services.EveOnline.Util
Imports Services.EveOnline.Enums

Namespace EveOnline.DataEntities.Eve
<Serializable()>
Public Class CharacterNames
    Inherits DataEntity

#Region " Private Members "
    Private _characterNames As New List(Of CharacterNameId)
#End Region

#Region " Public Properties "
    Public ReadOnly Property CharacterNames() As List(Of CharacterNameId)
        Get
            Return (_characterNames)
        End Get
    End Property
#End Region

    Public Sub New()
        MyBase.New(DataEntityTypes.CharacterNames)
    End Sub

    Public Sub New(ByVal xmlData As String)
        MyBase.New(DataEntityTypes.CharacterNames)
        Parse(xmlData)
    End Sub

    Friend Overrides Sub Parse(ByVal xmlHelper As XmlHelper)
        ' The helper is pointed at the "rowset" descendant before ParseRowSet runs. The returned
        ' list replaces the field, so earlier references to CharacterNames keep the old rows.
        xmlHelper.MoveFromOriginalFirstDescendant("rowset")
        _characterNames = xmlHelper.ParseRowSet(Of CharacterNameId)()
    End Sub

    Public Overloads Overrides Function ToString() As String
        Return (String.Format("Character Name count: {0}", _characterNames.Count.ToString()))
    End Function
End Class
End Namespace
