Imports Services.EveOnline.Enums
Imports Services.EveOnline.Util
Imports Services.EveOnline.Util.Enums

Namespace EveOnline.DataEntities.Character.CharacterSubClasses
    ''' <summary>
    ''' Title class.
    ''' Contains Data about a Title of a Character.
    ''' ( charNamesList.xml.aspx, titles... )
    ''' </summary>
    <Serializable()>
    Public Class Title : Inherits DataEntity

#Region "Members"

        Private _titleId As Int32

        Private _titleName As String

#End Region

#Region "Properties"
        ''' <summary>
        ''' Gets the Identifier of the Title
        ''' </summary>
        ''' <value></value>
        Public ReadOnly Property TitleId As Int32
            Get
                Return _titleId
            End Get
        End Property
        ''' <summary>
        ''' Gets the Name of the Title
        ''' </summary>
        ''' <value></value>
        Public ReadOnly Property TitleName As String
            Get
                Return _titleName
            End Get
        End Property
#End Region

#Region "Constructor"

        Public Sub New()
            MyBase.New(DataEntityTypes.Title)
        End Sub

        ''' <summary>
        ''' Parses at once; the base constructor sets the Title entity type before Parse runs.
        ''' </summary>
        Public Sub New(xmlData As String)
            MyBase.New(DataEntityTypes.Title)
            Me.Parse(xmlData)
        End Sub

#End Region

#Region "Methods"

#Region "Parse"

        Friend Overrides Sub Parse(xmlHelper As XmlHelper)

            ' Both values are attributes of the row element; titleID is read as Int32, while Role
            ' reads its id as Int64.
            _titleId = xmlHelper.ParseToValue(Of Int32)("titleID", XmlEntities.Attribute)
            _titleName = xmlHelper.ParseToValue(Of String)("titleName", XmlEntities.Attribute)

        End Sub

#End Region

        Public Overrides Function ToString() As String
            ' Shows only the name; a Nothing name yields an empty string.
            Return $"{_titleName}"
        End Function
#End Region

    End Class
End Namespace
