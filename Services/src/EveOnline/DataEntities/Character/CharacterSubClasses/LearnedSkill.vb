Imports Services.EveOnline.Enums
Imports Services.EveOnline.Util
Imports Services.EveOnline.Util.Enums

Namespace EveOnline.DataEntities.Character.CharacterSubClasses
    ''' <summary>
    ''' LearnedSkill class.
    ''' Contains Data about a known Skill of a Character.
    ''' ( <b>charNamesList.xml.aspx, skills</b> )
    ''' </summary>
    <Serializable()> _
    Public Class LearnedSkill : Inherits DataEntity

#Region "Members"

        Private _typeId As Int32

        Private _skillPoints As Int32

        Private _skillLevel As Int32

        ''' <summary>
        ''' Held as Boolean although the Published property exposes it as Int32.
        ''' </summary>
        Private _published As Boolean

#End Region

#Region "Properties"

        ''' <summary>
        ''' Gets the ID of the skill's type.
        ''' </summary>
        ''' <value></value>
        Public ReadOnly Property TypeId As Int32
            Get
                Return _typeId
            End Get
        End Property

        ''' <summary>
        ''' Gets the amount of skillpoints you invested into the skill.
        ''' </summary>
        ''' <value></value>
        Public ReadOnly Property SkillPoints As Int32
            Get
                Return _skillPoints
            End Get
        End Property

        ''' <summary>
        ''' Gets the skill's learned level.
        ''' </summary>
        ''' <value></value>
        Public ReadOnly Property SkillLevel As Int32
            Get
                Return _skillLevel
            End Get
        End Property

        ''' <summary>
        ''' Gets the value if the skill is available for the Character's race.
        ''' </summary>
        ''' <value></value>
        Public ReadOnly Property Published As Int32
            Get
                ' In VB, CType(True, Int32) is -1, not 1; False gives 0. A caller testing for 1
                ' will never match.
                Return CType(_published, Int32)
            End Get
        End Property

#End Region

#Region "Constructor"

        ''' <summary>
        ''' Creates an empty LearnedSkill Entity that can be filled manually
        ''' </summary>
        Public Sub New()
            MyBase.New(DataEntityTypes.LearnedSkill)
        End Sub

        ''' <summary>
        ''' Creates a new LearnedSkill Entity and uses the Parse method to fill in the skills based on the Eve API XmlData feed
        ''' </summary>
        ''' <param name="xmlData">The API XmlData feed we expect that will contain a LearnedSkill definition for us to Parse </param>
        Public Sub New(xmlData As String)
            MyBase.New(DataEntityTypes.LearnedSkill)
            Me.Parse(xmlData)
        End Sub

#End Region

#Region "Methods"

#Region "-Parse"

        Friend Overrides Sub Parse(xmlHelper As XmlHelper)

            _typeId = xmlHelper.ParseToValue(Of Int32)("typeID", XmlEntities.Attribute)
            ' The attribute is all lower-case "skillpoints", unlike the camel-case names around
            ' it; XML names are case-sensitive.
            _skillPoints = xmlHelper.ParseToValue(Of Int32)("skillpoints", XmlEntities.Attribute)
            ' The level comes from the "level" attribute, not "skillLevel".
            _skillLevel = xmlHelper.ParseToValue(Of Int32)("level", XmlEntities.Attribute)
            _published = xmlHelper.ParseToValue(Of Boolean)("published", XmlEntities.Attribute)

        End Sub

#End Region

        Public Overrides Function ToString() As String
            ' Shows the numeric type id, as this class holds no skill name.
            Return $"{_typeId.ToString} - level: {_skillLevel.ToString} -- skillpoints: {_skillPoints.ToString}"
        End Function
#End Region

    End Class
End Namespace
