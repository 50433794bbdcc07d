' Represents one implant as a type ID and a type name. These are set either directly through the
' two-value constructor or from the typeID and typeName XML attributes by Parse. The string
' constructor passes the XML to the base class's Parse overload, and this type supplies the
' XmlHelper overload that reads the attributes.
Imports Services.EveOnline.Enums
Imports Services.EveOnline.Util
Imports Services.EveOnline.Util.Enums

Namespace EveOnline.DataEntities.Character.CharacterSubClasses
    ''' <summary>
    ''' Implant class
    ''' Contains a Implants of an EveOnline Character ( <b>charNamesList.xml.aspx, jumpCloneImplants</b> ).
    ''' </summary>
    <Serializable()>
    Public Class Implant : Inherits DataEntity

#Region "Members"

        Private _typeId As Int32

        Private _typeName As String
#End Region

#Region "Properties"

        ''' <summary>
        ''' Gets the TypeId of the Implant.
        ''' </summary>
        ''' <value></value>
        Public ReadOnly Property TypeId As Int32
            Get
                Return _typeId
            End Get
        End Property
        ''' <summary>
        ''' Gets the TypeName of the Implant.
        ''' </summary>
        ''' <value></value>
        Public ReadOnly Property TypeName As String
            Get
                Return _typeName
            End Get
        End Property
#End Region

#Region "Constructor"

        Public Sub New()
            MyBase.New(DataEntityTypes.Implant)
        End Sub

        ''' <summary>
        ''' Builds an implant without XML when the caller already has both values; nothing is
        ''' checked, so a zero ID or a Nothing name is stored as given.
        ''' </summary>
        Public Sub New(tId As Int32, tName As String)
            MyBase.New(DataEntityTypes.Implant)

            _typeId = tId
            _typeName = tName
        End Sub

        Public Sub New(xmlData As String)
            MyBase.New(DataEntityTypes.Implant)
            Me.Parse(xmlData)
        End Sub

#End Region

#Region "Methods"

#Region "-Parse"

        Friend Overrides Sub Parse(xmlHelper As XmlHelper)

            _typeId = xmlHelper.ParseToValue(Of Int32)("typeID", XmlEntities.Attribute)
            _typeName = xmlHelper.ParseToValue(Of String)("typeName", XmlEntities.Attribute)

        End Sub

#End Region

        Public Overrides Function ToString() As String
            ' Shows only the name, so two implants that share a name but have different IDs print
            ' the same.
            Return $"{_typeName}"
        End Function
#End Region

    End Class
End Namespace
