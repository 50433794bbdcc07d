' Turns one blueprint activity entry from a parsed YAML document into objects. BlueprintActivity
' reads the activity name and its time, then builds a Material, Product or Skill for each item
' under its "materials", "products" and "skills" sequences. Each of these classes looks up its
' numeric id in the DataCore browser inside its own constructor, keeping the record it finds and a
' flag that its LinkState reports. The same dataCore is passed from the activity to every child it
' builds, so all linking happens while parsing rather than in a separate Link pass.
Imports Essence.Core
Imports Essence.Core.Enums
Imports YamlDotNet.RepresentationModel

Namespace Tables.Inventory.BlueprintSubClasses
    ''' <summary>
    ''' One activity of a blueprint, with its duration and the materials, products and skills parsed
    ''' from its YAML mapping.
    ''' </summary>
    Public Class BlueprintActivity
#Region "Private member variables"
        ''' <summary>
        ''' Stays -1 when the activity name is not one of the five known names; the constructor then
        ''' skips the lookup and ToString prints "-1".
        ''' </summary>
        Friend _ActivityId As Integer = -1
        Friend _Time As Integer = 0
        Friend _Materials As New List(Of Material)
        Friend _Products As New List(Of Product)
        Friend _Skills As New List(Of Skill)
        Friend _ActivityType As ResearchAndManufacturing.Activity
        ''' <summary>
        ''' Set only by the YAML constructor, and only when the activity lookup succeeds.
        ''' </summary>
        Private ReadOnly _activityTypeLinked As Boolean

#End Region
#Region "Properties"
        ''' <summary>
        ''' Reports NotLinked or FullyLinked depending on whether ActivityType was found. An
        ''' instance built with the parameterless constructor is always NotLinked.
        ''' </summary>
        Public ReadOnly Property LinkState As Enums.LinkStates
            Get
                If Not _activityTypeLinked Then Return Enums.LinkStates.NotLinked
                If _activityTypeLinked Then Return Enums.LinkStates.FullyLinked
                Return Enums.LinkStates.PartiallyLinked
            End Get
        End Property

        Public ReadOnly Property ActivityId As Integer
            Get
                Return _ActivityId
            End Get
        End Property

        Public ReadOnly Property Time As Integer
            Get
                Return _Time
            End Get
        End Property

        ''' <summary>
        ''' Callers get a read-only view, but the Friend field behind it can still be changed from
        ''' inside the assembly.
        ''' </summary>
        Public ReadOnly Property Materials As IReadOnlyList(Of Material)
            Get
                Return _Materials
            End Get
        End Property

        Public ReadOnly Property Products As IReadOnlyList(Of Product)
            Get
                Return _Products
            End Get
        End Property

        Public ReadOnly Property Skills As IReadOnlyList(Of Skill)
            Get
                Return _Skills
            End Get
        End Property

        Public ReadOnly Property ActivityType As ResearchAndManufacturing.Activity
            Get
                Return _ActivityType
            End Get
        End Property


#End Region
#Region "Constructors"
        Public Sub New()
        End Sub

        ''' <summary>
        ''' The node key is the activity name and the value is a mapping whose "time", "materials",
        ''' "products" and "skills" keys are all optional. A missing key leaves time at 0 or that
        ''' list empty.
        ''' </summary>
        Public Sub New(node As KeyValuePair(Of YamlNode, YamlNode), ByRef dataCore As DataCore)
            Dim scalar As New YamlScalarNode()

            If CType(node.Value, YamlMappingNode).Children.TryGetValue(New YamlScalarNode("time"), scalar) Then _Time = scalar

            ' Maps the activity name to the numeric id used for the lookup; for example
            ' "research_material" gives 4 and "invention" gives 8.
            Select Case CType(node.Key, YamlScalarNode).Value
                Case "manufacturing"
                    _ActivityId = 1
                Case "copying"
                    _ActivityId = 5
                Case "research_time"
                    _ActivityId = 3
                Case "research_material"
                    _ActivityId = 4
                Case "invention"
                    _ActivityId = 8
            End Select

            ' The lookup runs only when a known name has set the id. If it fails, _ActivityType
            ' stays Nothing and LinkState reports NotLinked.
            If _ActivityId <> -1 AndAlso Not _activityTypeLinked AndAlso dataCore.Browser.TryFind(DataTables.Activities, _ActivityId, _ActivityType) Then _activityTypeLinked = True

            ' This variable is reused for all three sequences; each loop runs only when its own
            ' TryGetValue returns True.
            Dim childYaml As New YamlSequenceNode()
            If CType(node.Value, YamlMappingNode).Children.TryGetValue(New YamlScalarNode("materials"), childYaml) Then
                For Each child As YamlNode In childYaml.Children
                    ' Every sequence item must be a mapping, because the cast throws on any other
                    ' node kind.
                    _Materials.Add(New Material(CType(child, YamlMappingNode), dataCore))
                Next
            End If

            If CType(node.Value, YamlMappingNode).Children.TryGetValue(New YamlScalarNode("products"), childYaml) Then
                For Each child As YamlNode In childYaml.Children
                    _Products.Add(New Product(CType(child, YamlMappingNode), dataCore))
                Next
            End If

            If CType(node.Value, YamlMappingNode).Children.TryGetValue(New YamlScalarNode("skills"), childYaml) Then
                For Each child As YamlNode In childYaml.Children
                    _Skills.Add(New Skill(CType(child, YamlMappingNode), dataCore))
                Next
            End If


        End Sub

        ''' <summary>
        ''' Falls back to the numeric id when no activity record was found; an unlinked "copying"
        ''' entry, for example, prints "5".
        ''' </summary>
        Public Overrides Function ToString() As String
            If _ActivityType IsNot Nothing Then Return $"{_ActivityType.ActivityName}"
            Return $"{_ActivityId}"
        End Function

#End Region
    End Class

    ''' <summary>
    ''' One input of an activity: a quantity of an item type, linked to its ProductType while it is
    ''' constructed.
    ''' </summary>
    Public Class Material

        Friend _TypeId As Integer = -1
        Friend _Quantity As Long = 0
        Friend _MaterialProductType As ProductType
        Private ReadOnly _materialProductTypeLinked As Boolean

        Public ReadOnly Property LinkState As Enums.LinkStates
            Get
                If Not _materialProductTypeLinked Then Return Enums.LinkStates.NotLinked
                If _materialProductTypeLinked Then Return Enums.LinkStates.FullyLinked
                Return Enums.LinkStates.PartiallyLinked
            End Get
        End Property

        Public ReadOnly Property TypeId As Integer
            Get
                Return _TypeId
            End Get
        End Property

        Public ReadOnly Property Quantity As Long
            Get
                Return _Quantity
            End Get
        End Property

        Public ReadOnly Property MaterialProductType As ProductType
            Get
                Return _MaterialProductType
            End Get
        End Property

        Public Sub New()
        End Sub

        Public Sub New(child As YamlMappingNode, ByRef dataCore As DataCore)
            Dim scalar As New YamlScalarNode()
            ' The quantity goes through CInt, so it must fit the Integer range even though the
            ' field is a Long.
            If child.Children.TryGetValue(New YamlScalarNode("quantity"), scalar) Then _Quantity = CInt(scalar)
            If child.Children.TryGetValue(New YamlScalarNode("typeID"), scalar) Then _TypeId = scalar

            ' With no "typeID" key the id stays -1 and no lookup happens; a failed lookup leaves
            ' MaterialProductType as Nothing.
            If _TypeId <> -1 AndAlso Not _materialProductTypeLinked AndAlso dataCore.Browser.TryFind(DataTables.ProductTypes, _TypeId, _MaterialProductType) Then _materialProductTypeLinked = True
        End Sub

        ''' <summary>
        ''' When the type was not found, the raw id is printed instead, so 10 units of type 34 show
        ''' as "10 x 34".
        ''' </summary>
        Public Overrides Function ToString() As String
            If _MaterialProductType IsNot Nothing Then Return $"{_Quantity} x {_MaterialProductType.Name}"
            Return $"{_Quantity} x {_TypeId}"
        End Function
    End Class

    ''' <summary>
    ''' One output of an activity, with a quantity and a probability that stays 0 when the YAML has
    ''' no "probability" key.
    ''' </summary>
    Public Class Product

        Friend _TypeId As Integer = -1
        Friend _Quantity As Long = 0
        Friend _Probability As Double = 0
        Friend _ProductProductType As ProductType
        Private ReadOnly _productProductTypeLinked As Boolean

        Public ReadOnly Property LinkState As Enums.LinkStates
            Get
                If Not _productProductTypeLinked Then Return Enums.LinkStates.NotLinked
                If _productProductTypeLinked Then Return Enums.LinkStates.FullyLinked
                Return Enums.LinkStates.PartiallyLinked
            End Get
        End Property

        Public ReadOnly Property TypeId As Integer
            Get
                Return _TypeId
            End Get
        End Property

        Public ReadOnly Property Quantity As Long
            Get
                Return _Quantity
            End Get
        End Property

        Public ReadOnly Property Probability As Double
            Get
                Return _Probability
            End Get
        End Property

        Public ReadOnly Property ProductProductType As ProductType
            Get
                Return _ProductProductType
            End Get
        End Property

        Public Sub New()
        End Sub

        Public Sub New(child As YamlMappingNode, ByRef dataCore As DataCore)
            Dim scalar As New YamlScalarNode()
            If child.Children.TryGetValue(New YamlScalarNode("quantity"), scalar) Then _Quantity = CInt(scalar)
            ' Parsing with the invariant culture makes "0.3" read as 0.3 whatever decimal
            ' separator the machine's culture uses.
            If child.Children.TryGetValue(New YamlScalarNode("probability"), scalar) Then _Probability = Double.Parse(scalar.Value, Global.System.Globalization.CultureInfo.InvariantCulture)
            If child.Children.TryGetValue(New YamlScalarNode("typeID"), scalar) Then _TypeId = CInt(scalar)

            ' The same rule as for materials applies: the lookup needs a parsed id, and on failure
            ' ProductProductType stays Nothing.
            If _TypeId <> -1 AndAlso Not _productProductTypeLinked AndAlso dataCore.Browser.TryFind(DataTables.ProductTypes, _TypeId, _ProductProductType) Then _productProductTypeLinked = True
        End Sub

        Public Overrides Function ToString() As String
            If _ProductProductType IsNot Nothing Then Return $"{_Quantity} x {_ProductProductType.Name}"
            Return $"{_Quantity} x {_TypeId}"
        End Function
    End Class

    ''' <summary>
    ''' A skill an activity requires, given as a skill type id and a level, with the type linked
    ''' while it is constructed.
    ''' </summary>
    Public Class Skill
        Friend _TypeId As Integer = -1
        Friend _Level As UInteger = 0
        Friend _SkillProductType As ProductType
        Private ReadOnly _skillProductTypeLinked As Boolean

        Public ReadOnly Property LinkState As Enums.LinkStates
            Get
                If Not _skillProductTypeLinked Then Return Enums.LinkStates.NotLinked
                If _skillProductTypeLinked Then Return Enums.LinkStates.FullyLinked
                Return Enums.LinkStates.PartiallyLinked
            End Get
        End Property

        Public ReadOnly Property TypeId As Integer
            Get
                Return _TypeId
            End Get
        End Property

        ''' <summary>
        ''' The level is stored as a UInteger and widened to Long when it is read.
        ''' </summary>
        Public ReadOnly Property Level As Long
            Get
                Return _Level
            End Get
        End Property

        Public ReadOnly Property SkillProductType As ProductType
            Get
                Return _SkillProductType
            End Get
        End Property

        Public Sub New()
        End Sub

        Public Sub New(child As YamlMappingNode, ByRef dataCore As DataCore)
            Dim scalar As New YamlScalarNode()
            ' Without a "level" key the level stays 0.
            If child.Children.TryGetValue(New YamlScalarNode("level"), scalar) Then _Level = scalar
            If child.Children.TryGetValue(New YamlScalarNode("typeID"), scalar) Then _TypeId = scalar

            ' The skill id is looked up in the ProductTypes table, the same table materials and
            ' products use.
            If _TypeId <> -1 AndAlso Not _skillProductTypeLinked AndAlso dataCore.Browser.TryFind(DataTables.ProductTypes, _TypeId, _SkillProductType) Then _skillProductTypeLinked = True
        End Sub

        Public Overrides Function ToString() As String
            ' Prints "name: level" when the skill type was found, otherwise "typeId: level", for
            ' example "3380: 4".
            If _SkillProductType IsNot Nothing Then Return $"{_SkillProductType.Name}: {_Level}"
            Return $"{_TypeId}: {_Level}"
        End Function
    End Class
End Namespace
