Imports Essence.Core
Imports Essence.Core.Enums
Imports Essence.Tables.Enums
Imports Essence.Tables.Dogma
Imports YamlDotNet.RepresentationModel

Namespace Tables.Inventory
    ''' <summary>
    ''' An item type of the game (a ship, a module, a blueprint …), read from typeIDs. Linking
    ''' resolves its group and market group; attributes and materials are added by their own
    ''' tables' links.
    ''' </summary>
    Public Class ProductType
        Implements IDataTableEntry

#Region "Link"
        ''' <summary>
        ''' These two flags drive LinkState. Exactly one of them set gives PartiallyLinked.
        ''' </summary>
        Private _groupLinked As Boolean
        Private _marketGroupLinked As Boolean

        Public ReadOnly Property LinkState As LinkStates Implements IDataTableEntry.LinkState
            Get
                If Not _groupLinked AndAlso Not _marketGroupLinked Then
                    Return LinkStates.NotLinked
                ElseIf _groupLinked AndAlso _marketGroupLinked Then
                    Return LinkStates.FullyLinked
                Else
                    Return LinkStates.PartiallyLinked
                End If
            End Get
        End Property

        ''' <summary>
        ''' An id of -1 means none, so the flag is set without a lookup. A failed lookup leaves the
        ''' flag False, and a later call retries only that step.
        ''' </summary>
        Public Sub Link(ByRef dataCore As DataCore) Implements IDataTableEntry.Link
            If LinkState = LinkStates.FullyLinked Then Exit Sub

            ' A failed group lookup leaves _groupLinked False but does not stop Link. The market
            ' group step below still runs, so the two steps are retried independently.
            If _GroupId <> -1 AndAlso Not _groupLinked Then
                If dataCore.Browser.TryFind(DataTables.Groups, _GroupId, _Group) Then _groupLinked = True
            Else
                _groupLinked = True
            End If

            ' _MarketGroupId starts at -1, so a type read without a marketGroupID key is marked
            ' linked at once and MarketGroup stays Nothing.
            If _MarketGroupId <> -1 AndAlso Not _marketGroupLinked Then
                If dataCore.Browser.TryFind(DataTables.MarketGroups, _MarketGroupId, _MarketGroup) Then _marketGroupLinked = True
            Else
                _marketGroupLinked = True
            End If
        End Sub
#End Region

#Region "Member Properties"
        Friend _Group As Group
        Friend _MarketGroup As MarketGroup
        ''' <summary>
        ''' These lists are filled from outside the constructor through AddProductTypeAttribute and
        ''' AddProductTypeMaterial. Their contents depend on other tables having been linked.
        ''' </summary>
        Friend _Attributes As New List(Of ProductTypeAttribute)
        Friend _Materials As New List(Of ProductTypeMaterial)

        ''' <summary>
        ''' A value of -1 marks an id whose key was missing from the YAML. Link checks _GroupId and
        ''' _MarketGroupId against -1 before any lookup.
        ''' </summary>
        Friend _TypeId As Integer = -1
        Friend _GroupId As Integer = -1
        Friend _TypeName As String
        Friend _Description As String
        Friend _Mass As Double
        Friend _Volume As Double
        Friend _Capacity As Double
        Friend _PortionSize As Integer
        Friend _RaceId As Integer = -1
        ''' <summary>
        ''' BasePrice is a Decimal, unlike the Double physical values, so the parsed price keeps its
        ''' decimal digits exactly.
        ''' </summary>
        Friend _BasePrice As Decimal
        Friend _Published As Boolean
        Friend _MarketGroupId As Integer = -1
        Friend _IconId As Integer = -1
        Friend _Radius As Double
        Friend _GraphicId As Integer = -1
        Friend _SoundId As Integer = -1
#End Region

#Region "Public Properties (Getters)"
        Public ReadOnly Property TypeId As Integer
            Get
                Return _TypeId
            End Get
        End Property

        Public ReadOnly Property Name As String
            Get
                Return _TypeName
            End Get
        End Property

        Public ReadOnly Property Published As Boolean
            Get
                Return _Published
            End Get
        End Property

        Public ReadOnly Property MarketGroupId As Integer
            Get
                Return _MarketGroupId
            End Get
        End Property

        Public ReadOnly Property MarketGroup As MarketGroup
            Get
                Return _MarketGroup
            End Get
        End Property

        Public ReadOnly Property Group As Group
            Get
                Return _Group
            End Get
        End Property

        ''' <summary>
        ''' The getter returns the live list, not a copy. Attributes added by later linking show up
        ''' in a list taken earlier, which differs from DataCore's table lists.
        ''' </summary>
        Public ReadOnly Property Attributes As IReadOnlyList(Of ProductTypeAttribute)
            Get
                Return _Attributes
            End Get
        End Property
#End Region

#Region "Methods"
        Friend Sub AddProductTypeMaterial(material As ProductTypeMaterial)
            _Materials.Add(material)
        End Sub

        ''' <summary>
        ''' Duplicates are not checked here. ProductTypeAttribute.Link's flag is what keeps one
        ''' value from being added twice.
        ''' </summary>
        Friend Sub AddProductTypeAttribute(attribute As ProductTypeAttribute)
            _Attributes.Add(attribute)
        End Sub

        Public Overrides Function ToString() As String
            Return $"{_TypeName}"
        End Function
#End Region

#Region "Constructors"
        Public Sub New()
        End Sub

        ''' <summary>
        ''' Reads one entry of typeIDs.yaml, keyed by the type id; only the "en" name and
        ''' description are kept, the description only when <paramref name="loadDesc"/> is True.
        ''' </summary>
        Public Sub New(node As KeyValuePair(Of YamlNode, YamlNode), loadDesc As Boolean)
            Dim v As New YamlScalarNode
            ' The mapping key is the type id. CInt throws when the key is not a number.
            _TypeId = CInt(CType(node.Key, YamlScalarNode).Value)
            With CType(node.Value, YamlMappingNode).Children
                If .TryGetValue(New YamlScalarNode("groupID"), v) Then _GroupId = CInt(CStr(v))
                If .TryGetValue(New YamlScalarNode("mass"), v) Then _Mass = Double.Parse(v.Value, Global.System.Globalization.CultureInfo.InvariantCulture)
                If .TryGetValue(New YamlScalarNode("volume"), v) Then _Volume = Double.Parse(v.Value, Global.System.Globalization.CultureInfo.InvariantCulture)
                If .TryGetValue(New YamlScalarNode("capacity"), v) Then _Capacity = Double.Parse(v.Value, Global.System.Globalization.CultureInfo.InvariantCulture)
                If .TryGetValue(New YamlScalarNode("portionSize"), v) Then _PortionSize = CInt(CStr(v))
                If .TryGetValue(New YamlScalarNode("raceID"), v) Then _RaceId = CInt(CStr(v))
                ' NumberStyles.Float lets exponent forms parse: for example, "1.5E+3" becomes
                ' 1500, where Decimal.Parse's default style would throw.
                If .TryGetValue(New YamlScalarNode("basePrice"), v) Then _BasePrice = Decimal.Parse(v.Value, Global.System.Globalization.NumberStyles.Float, Global.System.Globalization.CultureInfo.InvariantCulture)
                If .TryGetValue(New YamlScalarNode("published"), v) Then _Published = CBool(CStr(v))
                If .TryGetValue(New YamlScalarNode("marketGroupID"), v) Then _MarketGroupId = CInt(CStr(v))
                If .TryGetValue(New YamlScalarNode("iconID"), v) Then _IconId = CInt(CStr(v))
                If .TryGetValue(New YamlScalarNode("radius"), v) Then _Radius = Double.Parse(v.Value, Global.System.Globalization.CultureInfo.InvariantCulture)
                If .TryGetValue(New YamlScalarNode("graphicID"), v) Then _GraphicId = CInt(CStr(v))
                If .TryGetValue(New YamlScalarNode("soundID"), v) Then _SoundId = CInt(CStr(v))

                ' This variable is reused for name and description. The value under each key must
                ' be a mapping of language codes for VB's ByRef write-back into a YamlMappingNode
                ' to succeed.
                Dim mapping As New YamlMappingNode
                If .TryGetValue(New YamlScalarNode("name"), mapping) Then
                    For Each item In mapping.Children
                        ' The first "en" key wins. If a type has no "en" name, _TypeName stays
                        ' Nothing and ToString returns an empty string.
                        If CType(item.Key, YamlScalarNode).Value = "en" Then
                            _TypeName = CType(item.Value, YamlScalarNode).Value
                            Exit For
                        End If
                    Next
                End If
                ' loadDesc is tested first, so the description lookup is skipped completely when
                ' it is False, and _Description stays Nothing.
                If loadDesc AndAlso .TryGetValue(New YamlScalarNode("description"), mapping) Then
                    For Each item In mapping.Children
                        If CType(item.Key, YamlScalarNode).Value = "en" Then
                            _Description = CType(item.Value, YamlScalarNode).Value
                            Exit For
                        End If
                    Next
                End If
            End With
        End Sub
#End Region
    End Class
End Namespace
