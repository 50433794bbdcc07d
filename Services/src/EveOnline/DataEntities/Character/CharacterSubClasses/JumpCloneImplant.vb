Imports Services.EveOnline.Enums
Imports Services.EveOnline.Util
Imports Services.EveOnline.Util.Enums

Namespace EveOnline.DataEntities.Character.CharacterSubClasses
    ''' <summary>
    ''' JumpCloneImplant class.
    ''' Contains Data about a JumpCloneImplant of a JumpClone.
    ''' ( <b>charNamesList.xml.aspx, jumpCloneImplants</b> )
    ''' </summary>
    <Serializable()>
    Public Class JumpCloneImplant : Inherits DataEntity

#Region "Members"

        ''' <summary>
        ''' Links the implant to a JumpClone by id only; no reference to the clone object is kept.
        ''' </summary>
        Private _jumpCloneId As Int32

        Private _typeId As Int32

        Private _typeName As String

#End Region

#Region "Properties"

        ''' <summary>
        ''' Gets the ID of the JumpClone this implant belongs to (see property _JumpCloneId )
        ''' </summary>
        ''' <value></value>
        Public ReadOnly Property JumpCloneId As Int32
            Get
                Return _jumpCloneId
            End Get
        End Property

        ''' <summary>
        ''' Gets the type Id of the Implant.
        ''' </summary>
        ''' <value></value>
        Public ReadOnly Property TypeId As Int32
            Get
                Return _typeId
            End Get
        End Property

        ''' <summary>
        ''' Gets the name of the implants type.
        ''' </summary>
        ''' <value> </value>
        Public ReadOnly Property TypeName As String
            Get
                Return _typeName
            End Get
        End Property

#End Region


#Region "Constructor"

        Public Sub New()
            MyBase.New(DataEntityTypes.JumpCloneImplant)
        End Sub

        Public Sub New(xmlData As String)
            MyBase.New(DataEntityTypes.JumpCloneImplant)
            Me.Parse(xmlData)
        End Sub

#End Region

        ''' <summary>
        ''' Reads the same attributes as Implant plus jumpCloneID, which Implant has no field for.
        ''' </summary>
        Friend Overrides Sub Parse(xmlHelper As XmlHelper)

            _jumpCloneId = xmlHelper.ParseToValue(Of Int32)("jumpCloneID", XmlEntities.Attribute)
            _typeId = xmlHelper.ParseToValue(Of Int32)("typeID", XmlEntities.Attribute)
            _typeName = xmlHelper.ParseToValue(Of String)("typeName", XmlEntities.Attribute)

        End Sub

        Public Overrides Function ToString() As String
            ' Shows only the type name; a Nothing name gives an empty string.
            Return $"{_typeName}"
        End Function
    End Class
End Namespace
