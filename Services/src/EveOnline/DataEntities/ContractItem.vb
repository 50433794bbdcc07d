Imports Services.EveOnline.Enums
Imports Services.EveOnline.Util
Imports Services.EveOnline.Util.Enums


Namespace EveOnline.DataEntities
    ''' <summary>
    ''' ContractItem class.
    ''' Holds Informations about a ContractItem.
    ''' </summary>
    <Serializable()>
    Public Class ContractItem : Inherits DataEntity

#Region "Members"

        Private _recordId As Int64

        ''' <summary>
        ''' typeId is Int64 here, while Implant and LearnedSkill read it as Int32.
        ''' </summary>
        Private _typeId As Int64

        Private _quantity As Int64

        ''' <summary>
        ''' An integer representing the raw quantity of items in a contract.
        ''' Use the "quantity" field if you wish to have an accurate reading of the true quantity of items available.
        ''' </summary>
        Private _rawQuantity As Int64

        ''' <summary>
        ''' A boolean value indicating whether the item is a singleton or not. Singletons quite literally are not stackable. Put another way, items of quantity 2 or higher can be stacked and act as if they were of quantity 1. In the case of all singleton items, they will have the "singleton" flag set to true and all stackable items will have the flag set to "false".
        ''' </summary>
        Private _singleton As Boolean

        ''' <summary>
        ''' A boolean value indicating whether the seller is including the item in the contract's sale. This will always be the case for Item Exchange contracts.
        ''' </summary>
        Private _included As Boolean

#End Region

#Region "Properties"

        ''' <summary>
        ''' Gets the ID is unique to the individual item in question.
        ''' </summary>
        ''' <value></value>
        Public ReadOnly Property RecordId As Int64
            Get
                Return _recordId
            End Get
        End Property

        ''' <summary>
        ''' Gets the TypeID identifies the item in question. This will be prevalent throughout many API systems, so it's a good ID to "hang" on to once you start programming with the API.
        ''' </summary>
        ''' <value> </value>
        Public ReadOnly Property TypeId As Int64
            Get
                Return _typeId
            End Get
        End Property

        ''' <summary>
        ''' Gets the quantity of items in a contract.
        ''' </summary>
        ''' <value></value>
        Public ReadOnly Property Quantity As Int64
            Get
                Return _quantity
            End Get
        End Property

        ''' <summary>
        ''' Gets the raw quantity of items in a contract.
        ''' </summary>
        ''' <value></value>
        Public ReadOnly Property RawQuantity As Int64
            Get
                Return _rawQuantity
            End Get
        End Property

        ''' <summary>
        ''' Gets if the item is a singleton or not
        ''' </summary>
        ''' <value></value>
        Public ReadOnly Property Singleton As Boolean
            Get
                Return _singleton
            End Get
        End Property

        ''' <summary>
        ''' Gets the information if the seller is including the item in the contract's sale
        ''' </summary>
        ''' <value></value>
        Public ReadOnly Property Included As Boolean
            Get
                Return _included
            End Get
        End Property

#End Region

#Region "Constructor"

        Public Sub New()
            MyBase.New(DataEntityTypes.ContractItem)
        End Sub

        Public Sub New(xmlData As String)
            MyBase.New(DataEntityTypes.ContractItem)
            Me.Parse(xmlData)
        End Sub

#End Region

#Region "Methods"

#Region "-Parse"

        ''' <summary>
        ''' Every value except rawQuantity is read unconditionally from the row's attributes.
        ''' </summary>
        Friend Overrides Sub Parse(xmlHelper As XmlHelper)

            _recordId = xmlHelper.ParseToValue(Of Int64)("recordID", XmlEntities.Attribute)
            _typeId = xmlHelper.ParseToValue(Of Int64)("typeID", XmlEntities.Attribute)
            _quantity = xmlHelper.ParseToValue(Of Int64)("quantity", XmlEntities.Attribute)
            ' rawQuantity is optional: when the attribute is absent the field keeps its default of
            ' 0, which cannot be told apart from an explicit 0.
            If xmlHelper.Contains("rawQuantity", XmlEntities.Attribute) Then
                _rawQuantity = xmlHelper.ParseToValue(Of Int64)("rawQuantity", XmlEntities.Attribute)
            End If
            _singleton = xmlHelper.ParseToValue(Of Boolean)("singleton", XmlEntities.Attribute)
            _included = xmlHelper.ParseToValue(Of Boolean)("included", XmlEntities.Attribute)

        End Sub

#End Region

        Public Overrides Function ToString() As String
            ' Shows type id and quantity only, not rawQuantity or the included flag.
            Return $"{_typeId}: {_quantity}"
        End Function
#End Region

    End Class
End Namespace
