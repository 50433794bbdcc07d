' Collects character rows of a reply into a list of ApiCharacter entities, one per row of the
' first rowset found.
Imports Services.EveOnline.Enums
Imports Services.EveOnline.Util


Namespace EveOnline.DataEntities.Account
<Serializable>
Public Class ApiCharacterList
    Inherits DataEntity
    Private _characters As New List(Of ApiCharacter)

#Region "Properties"
    Public ReadOnly Property Characters As List(Of ApiCharacter)
        Get
            Return _characters
        End Get
    End Property
#End Region

#Region "Ctors"
    Sub New()
        MyBase.New(DataEntityTypes.ApiCharacterList)
    End Sub
    Sub New(xmlData As String)
        MyBase.New(DataEntityTypes.ApiCharacterList)
        Parse(xmlData)
    End Sub
#End Region

#Region "Methods"
    Friend Overrides Sub Parse(xmlHelper As XmlHelper)
        ' Rowset parsing starts from the first rowset descendant of the original node, so only
        ' that rowset is selected, and the list is replaced rather than appended to.
        xmlHelper.MoveFromOriginalFirstDescendant("rowset")
        _characters = xmlHelper.ParseRowSet(Of ApiCharacter)()
    End Sub
    Public Overrides Function ToString() As String
        Return String.Format("Character count: {0}", _characters.Count.ToString)
    End Function
#End Region
End Class
End Namespace
