Imports Services.EveOnline.Enums
Imports Services.EveOnline.Util
Imports Services.EveOnline.Util.Enums

Namespace EveOnline.DataEntities.Character.CharacterSubClasses
    ''' <summary>
    ''' CharacterJumpClone class
    ''' Contains a CharacterJumpClone of a EveOnline Character ( <b>charNamesList.xml.aspx, jumpClones</b> ).
    ''' </summary>
    <Serializable()>
    Public Class JumpClone : Inherits DataEntity

#Region "Members"

        Private _jumpCloneId As Int32

        Private _typeId As Int32

        Private _locationId As Int32

        Private _cloneName As String

        ''' <summary>
        ''' Parse never adds to this list; being Friend, it can only be filled by code in the same
        ''' assembly.
        ''' </summary>
        Friend _Implants As List(Of Implant)

#End Region

#Region "Properties"
        ''' <summary>
        ''' Gets the JumpCloneId identifying the JumpClone.
        ''' </summary>
        ''' <value></value>
        Public ReadOnly Property JumpCloneId As Int32
            Get
                Return _jumpCloneId
            End Get
        End Property

        ''' <summary>
        ''' Gets the Type of the ship the JumpClone reflects.
        ''' </summary>
        ''' <value></value>
        Public ReadOnly Property TypeId As Int32
            Get
                Return _typeId
            End Get
        End Property

        ''' <summary>
        ''' Gets the Station where the Character can jump to via this Clone.
        ''' </summary>
        ''' <value></value>
        Public ReadOnly Property LocationId As Int32
            Get
                Return _locationId
            End Get
        End Property

        ''' <summary>
        ''' Gets the Name of the JumpClone
        ''' </summary>
        ''' <value></value>
        Public ReadOnly Property CloneName As String
            Get
                Return _cloneName
            End Get
        End Property

        ''' <summary>
        ''' Gets a selection of Implants in this JumpClone.
        ''' </summary>
        ''' <value></value>
        Public ReadOnly Property Implants As IReadOnlyList(Of Implant)
            Get
                ' Hands out the same list instance, so implants added later show up through this
                ' property.
                Return _Implants
            End Get
        End Property

#End Region

#Region "Constructor"

        Public Sub New()
            MyBase.New(DataEntityTypes.JumpClone)

            ' Created in both constructors so that ToString can read Count without a Nothing
            ' check.
            _Implants = New List(Of Implant)
        End Sub
        Public Sub New(xmlData As String)
            MyBase.New(DataEntityTypes.JumpClone)

            _Implants = New List(Of Implant)

            Me.Parse(xmlData)
        End Sub
#End Region

#Region "Methods"

#Region "-Parse"

        Friend Overrides Sub Parse(xmlHelper As XmlHelper)

            _jumpCloneId = xmlHelper.ParseToValue(Of Int32)("jumpCloneID", XmlEntities.Attribute)
            _typeId = xmlHelper.ParseToValue(Of Int32)("typeID", XmlEntities.Attribute)
            _locationId = xmlHelper.ParseToValue(Of Int32)("locationID", XmlEntities.Attribute)
            _cloneName = xmlHelper.ParseToValue(Of String)("cloneName", XmlEntities.Attribute)

        End Sub

#End Region

        Public Overrides Function ToString() As String
            ' Whitespace-only names count as blank, so the location id is shown instead, e.g.
            ' "1234- implants: 0".
            If Not String.IsNullOrWhiteSpace(_cloneName) Then Return $"{_cloneName} - implants: {_Implants.Count.ToString}"
            Return $"{_locationId}- implants: {_Implants.Count.ToString}"
        End Function
#End Region

    End Class
End Namespace
