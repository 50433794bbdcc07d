Imports Services.EveOnline.Enums
Imports Services.EveOnline.Util
Imports Services.EveOnline.Util.Enums

Namespace EveOnline.DataEntities.Character.CharacterSubClasses
    ''' <summary>
    ''' Role class.
    ''' Contains Data about a Role of a Character.
    ''' ( <b>charNamesList.xml.aspx, roles... </b> )
    ''' </summary>
    <Serializable()>
    Public Class Role : Inherits DataEntity

#Region "Members"

        Private _roleId As Int64

        Private _roleName As String

#End Region

#Region "Properties"

        ''' <summary>
        ''' Gets the ID of the Role.
        ''' </summary>
        ''' <value></value>
        Public ReadOnly Property RoleId As Int64
            Get
                Return _roleId
            End Get
        End Property

        ''' <summary>
        ''' Gets the Name of the Role.
        ''' </summary>
        ''' <value></value>
        Public ReadOnly Property RoleName As String
            Get
                Return _roleName
            End Get
        End Property

#End Region


#Region "Constructor"

        Public Sub New()
            MyBase.New(DataEntityTypes.Role)
        End Sub

        ''' <summary>
        ''' Parses at once; the base constructor sets the Role entity type before Parse runs.
        ''' </summary>
        Public Sub New(xmlData As String)
            MyBase.New(DataEntityTypes.Role)

            Me.Parse(xmlData)
        End Sub

#End Region

#Region "Methods"

#Region "-Parse"
        Friend Overrides Sub Parse(xmlHelper As XmlHelper)

            ' roleID is read as Int64, unlike the Int32 ids of Title and the other character
            ' entities.
            _roleId = xmlHelper.ParseToValue(Of Int64)("roleID", XmlEntities.Attribute)
            _roleName = xmlHelper.ParseToValue(Of String)("roleName", XmlEntities.Attribute)

        End Sub

#End Region

        Public Overrides Function ToString() As String
            ' Shows only the name; a Nothing name yields an empty string.
            Return $"{_roleName}"
        End Function
#End Region

    End Class
End Namespace
