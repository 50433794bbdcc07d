' Holds one attribute enhancer of a character, pairing an augmentator name and value with the name
' of the attribute it applies to. The string constructor passes the XML to the base class's Parse
' overload, and this type supplies the XmlHelper overload that reads the augmentator fields. The
' attribute name is not read there and is left for other code in the assembly to set.
Imports Services.EveOnline.Enums
Imports Services.EveOnline.Util
Imports Services.EveOnline.Util.Enums

Namespace EveOnline.DataEntities.Character.CharacterSubClasses
    ''' <summary>
    ''' AttributesEnhancer class.
    ''' Contains all Data of an Character's AttributeEnhancer ( <b>charNamesList.xml.aspx, attributeEnhancers</b> ).
    ''' </summary>
    <Serializable()>
    Public Class AttributeEnhancer : Inherits DataEntity

#Region "Members"

        ''' <summary>
        ''' Friend so other code in the assembly can fill it; Parse never sets it, so it stays
        ''' Nothing unless assigned from outside.
        ''' </summary>
        Friend _AttributeName As String

        Private _augmentatorValue As Int32

        Private _augmentatorName As String

#End Region

#Region "Properties"
        ''' <summary>
        ''' Gets the Name of the Attribute this AttributeEnhancer is for.
        ''' </summary>
        ''' <value></value>
        Public ReadOnly Property AttributeName As String
            Get
                Return _AttributeName
            End Get
        End Property

        Public ReadOnly Property AugmentatorValue As Int32
            Get
                Return _augmentatorValue
            End Get
        End Property

        Public ReadOnly Property AugmentatorName As String
            Get
                Return _augmentatorName
            End Get
        End Property
#End Region

#Region "Constructor"

        ''' <summary>
        ''' Leaves every field at its default until Parse runs or Friend code assigns
        ''' _AttributeName.
        ''' </summary>
        Public Sub New()
            MyBase.New(DataEntityTypes.AttributeEnhancer)
        End Sub

        Public Sub New(xmlData As String)
            MyBase.New(DataEntityTypes.AttributeEnhancer)
            ' Parses at construction, so on return every field except the attribute name is
            ' filled.
            Me.Parse(xmlData)
        End Sub

#End Region

#Region "Methods"

#Region "-Parse"

        Friend Overrides Sub Parse(xmlHelper As XmlHelper)

            ' Both values are read as descendant elements, unlike the attributes used by sibling
            ' entities, so the XML must carry augmentatorName and augmentatorValue as child
            ' elements.
            _augmentatorName = xmlHelper.ParseToValue(Of String)("augmentatorName", XmlEntities.DescendantElement)
            _augmentatorValue = xmlHelper.ParseToValue(Of Int32)("augmentatorValue", XmlEntities.DescendantElement)

        End Sub

#End Region

        Public Overrides Function ToString() As String
            ' The attribute name appears here only if it was set from outside Parse.
            Return $"{_augmentatorName}: augments {_AttributeName} by {_augmentatorValue}"
        End Function
#End Region

    End Class
End Namespace
