' Answers lookup questions against one DataCore: finding records by id or by name, testing whether
' a product or market group sits under another market group, listing the products of market
' groups, classifying blueprints and finding solar systems. Id lookups go through TryFind, which
' picks the DataCore dictionary matching a DataTables value. Name lookups scan a table
' case-insensitively and return the first match. Every market-group test walks the Parent chain
' upward and compares MarketGroupId, so the id and name overloads only resolve their arguments and
' hand off to the MarketGroup-based versions. Most methods throw unless the table they read has
' rows, and the market-group walks also need that table flagged in LinkedTables.
Imports Essence.Core.DataCore
Imports Essence.Core.Enums
Imports Essence.Tables
Imports Essence.Tables.Character
Imports Essence.Tables.Dogma
Imports Essence.Tables.Enums
Imports Essence.Tables.Inventory
Imports Essence.Tables.Inventory.BlueprintSubClasses
Imports Essence.Tables.Map
Imports Essence.Tables.ResearchAndManufacturing
Imports Essence.Tables.StationsAndServices
Imports Essence.Tables.System

Namespace Core
    ''' <remarks>The DataCoreBrowser is a class that can find anything within the datacore.
    ''' It also has various easy to use properties for finding cached data of the 3rd party.
    ''' Internally any data retrieved is cached within the datacore itself for quick access in the future.
    ''' </remarks>
    Public Class DataCoreBrowser
        ''' <summary>
        ''' The single DataCore every lookup reads from; it is set once in the constructor and is
        ''' never replaced, so changes to that instance's tables are seen by later calls.
        ''' </summary>
        Private ReadOnly _dc As DataCore

        ''' <summary>
        ''' ByRef on a reference-type parameter only matters if the callee reassigns it; here the
        ''' reference is just stored, so the browser shares the caller's DataCore rather than owning
        ''' a copy.
        ''' </summary>
        Public Sub New(ByRef dataCore As DataCore)
            _dc = dataCore
        End Sub

#Region "General Find"

        ''' <summary>
        ''' Looks up one record by id in the table chosen by dTable and returns it through obj as
        ''' Object, so callers cast or pass a typed variable that VB converts on copy-back. An empty
        ''' table gives False with obj set to Nothing rather than an exception, and a dTable value
        ''' that is not exactly one of the listed cases falls to Case Else with the same result.
        ''' </summary>
        Public Function TryFind(ByVal dTable As DataTables, ByVal id As Long, ByRef obj As Object) As Boolean
            Select Case dTable
                Case DataTables.Units
                    ' Exit Select leaves the Select block and falls through to the shared obj =
                    ' Nothing / Return False at the end, so an unloaded table looks the same as a
                    ' missing id to the caller.
                    If _dc._UnitsTable.Count = 0 Then Exit Select
                    Return _dc._UnitsTable.TryGetValue(id, obj)
                Case DataTables.AttributeTypes
                    If _dc._AttributeTypesTable.Count = 0 Then Exit Select
                    Return _dc._AttributeTypesTable.TryGetValue(id, obj)
                ' Unlike the other cases this one is not a dictionary lookup: it scans every
                ' ProductTypeAttribute and collects those whose TypeId equals id, so the cost
                ' grows with the whole attribute table.
                Case DataTables.ProductTypeAttributes
                    If _dc._ProductTypeAttributesTable.Count = 0 Then Exit Select
                    Dim result As New List(Of ProductTypeAttribute)
                    For Each pta In _dc.ProductTypeAttributes
                        If pta.TypeId = id Then result.Add(pta)
                    Next
                    obj = result
                    ' Returns True whenever the table has rows, even if no attribute matched;
                    ' callers get an empty List in that case and must check its Count rather than
                    ' the return value.
                    Return True
                Case DataTables.ProductTypes
                    If _dc._ProductTypesTable.Count = 0 Then Exit Select
                    Return _dc._ProductTypesTable.TryGetValue(id, obj)
                Case DataTables.MarketGroups
                    If _dc._MarketGroupsTable.Count = 0 Then Exit Select
                    Return _dc._MarketGroupsTable.TryGetValue(id, obj)
                Case DataTables.Categories
                    If _dc._CategoriesTable.Count = 0 Then Exit Select
                    Return _dc._CategoriesTable.TryGetValue(id, obj)
                Case DataTables.Groups
                    If _dc._GroupsTable.Count = 0 Then Exit Select
                    Return _dc._GroupsTable.TryGetValue(id, obj)
                Case DataTables.Races
                    If _dc._RacesTable.Count = 0 Then Exit Select
                    Return _dc._RacesTable.TryGetValue(id, obj)
                Case DataTables.Factions
                    If _dc._FactionsTable.Count = 0 Then Exit Select
                    Return _dc._FactionsTable.TryGetValue(id, obj)
                Case DataTables.Moons
                    If _dc._MoonsTable.Count = 0 Then Exit Select
                    Return _dc._MoonsTable.TryGetValue(id, obj)
                Case DataTables.Planets
                    If _dc._PlanetsTable.Count = 0 Then Exit Select
                    Return _dc._PlanetsTable.TryGetValue(id, obj)
                Case DataTables.Regions
                    If _dc._RegionsTable.Count = 0 Then Exit Select
                    Return _dc._RegionsTable.TryGetValue(id, obj)
                Case DataTables.Constellations
                    If _dc._ConstellationsTable.Count = 0 Then Exit Select
                    Return _dc._ConstellationsTable.TryGetValue(id, obj)
                Case DataTables.SolarSystems
                    If _dc._SolarSystemsTable.Count = 0 Then Exit Select
                    Return _dc._SolarSystemsTable.TryGetValue(id, obj)
                Case DataTables.Stations
                    If _dc._StationsTable.Count = 0 Then Exit Select
                    Return _dc._StationsTable.TryGetValue(id, obj)
                Case DataTables.Activities
                    If _dc._ActivitiesTable.Count = 0 Then Exit Select
                    Return _dc._ActivitiesTable.TryGetValue(id, obj)
                Case DataTables.Blueprints
                    If _dc._BlueprintsTable.Count = 0 Then Exit Select
                    Return _dc._BlueprintsTable.TryGetValue(id, obj)
                Case DataTables.SolarSystemConnections
                    If _dc._SolarSystemConnectionsTable.Count = 0 Then Exit Select
                    Return _dc._SolarSystemConnectionsTable.TryGetValue(id, obj)
                ' Tables not listed here, such as ones with no id dictionary handled by this
                ' method, are reported as not found instead of throwing.
                Case Else
                    obj = Nothing
                    Return False
            End Select
            ' Reached only through Exit Select, that is when the selected table has no rows.
            obj = Nothing
            Return False
        End Function

        ''' <summary>
        ''' Finds a product type by exact name, ignoring case. An unloaded table or a blank name
        ''' throws rather than returning False, so False means only that no name matched.
        ''' </summary>
        Public Function TryFindProductTypeByName(ByVal productTypeName As String, ByRef productType As ProductType) As Boolean
            If Me._dc._ProductTypesTable.Count = 0 Then
                Throw New Exception("DataCore's ProductTypes table needs to be loaded.")
            End If

            If String.IsNullOrWhiteSpace(productTypeName) Then
                Throw New ArgumentNullException("productTypeName", "Parameter 'productTypeName' cannot be empty or null.")
            End If

            ' Linear scan in the order DataCore.ProductTypes yields items; when two types share a
            ' name ignoring case, the first one yielded wins. Both sides are lower-cased with the
            ' invariant culture on every comparison.
            productType = Me._dc.ProductTypes.FirstOrDefault(Function(z) z.Name.ToLowerInvariant = productTypeName.ToLowerInvariant)
            Return productType IsNot Nothing
        End Function

        ''' <summary>
        ''' Finds a blueprint by the name of its BlueprintProductType, accepting either the full
        ''' blueprint name or the plain product name. Blueprints with no BlueprintProductType are
        ''' skipped, so they can never be matched by name.
        ''' </summary>
        Public Function TryFindBlueprintByName(ByVal productTypeName As String, ByRef blueprint As Blueprint) As Boolean
            If Me._dc._BlueprintsTable.Count = 0 Then
                Throw New Exception("DataCore's Blueprint table needs to be loaded.")
            End If

            If String.IsNullOrWhiteSpace(productTypeName) Then
                Throw New ArgumentNullException("productTypeName", "Parameter 'productTypeName' cannot be empty or null.")
            End If
            ' Example: "Widget" does not contain "blueprint", so it is compared as "widget
            ' blueprint"; "Widget Blueprint" already contains it and is compared as-is. The check
            ' is case-insensitive, so "WIDGET BLUEPRINT" also goes down the first branch.
            If productTypeName.ToLowerInvariant.Contains("blueprint") Then
                blueprint = _dc.Blueprints.FirstOrDefault(Function(z) z.BlueprintProductType IsNot Nothing AndAlso z.BlueprintProductType.Name.ToLowerInvariant = $"{productTypeName.ToLowerInvariant}")
            Else
                blueprint = _dc.Blueprints.FirstOrDefault(Function(z) z.BlueprintProductType IsNot Nothing AndAlso z.BlueprintProductType.Name.ToLowerInvariant = $"{productTypeName.ToLowerInvariant} blueprint")
            End If

            Return blueprint IsNot Nothing
        End Function

        ''' <summary>
        ''' Shared, so it needs no browser instance and reads only the blueprint's already-linked
        ''' object graph. The checks run in a fixed order and the first one that applies decides the
        ''' result: not fully linked gives Unknown, no product type gives Unused, unpublished gives
        ''' Unpublished, and only then are the manufacturing activity and the product's attributes
        ''' examined.
        ''' </summary>
        Public Shared Function DetermineBlueprintType(bpo As Blueprint) As BlueprintTypes
            ' This check must come first because every later step follows links (product type,
            ' activities, attributes) that are only guaranteed once the blueprint is FullyLinked.
            If bpo.LinkState <> LinkStates.FullyLinked Then
                Return BlueprintTypes.Unknown
            End If

            If bpo.BlueprintProductType Is Nothing Then
                Return BlueprintTypes.Unused
            End If

            If bpo.BlueprintProductType.Published = False Then
                Return BlueprintTypes.Unpublished
            End If

            'Check if it is buildable.
            Dim mfg As BlueprintActivity = bpo.Activies.FirstOrDefault(Function(x) x.ActivityType.ActivityName = "Manufacturing")

            ' A blueprint with no activity named exactly "Manufacturing" (case-sensitive) cannot
            ' be built. It is AncientRelic only when its product type's market group is named
            ' "Ancient Relics"; otherwise it is Unused.
            If mfg Is Nothing Then
                If Not bpo.BlueprintProductType.MarketGroup Is Nothing Then
                    If bpo.BlueprintProductType.MarketGroup.Name = "Ancient Relics" Then
                        Return BlueprintTypes.AncientRelic
                    End If
                End If
                Return BlueprintTypes.Unused
            End If


            'Get the meta group first? Nope, just get the tech level values which will identify factions.
            Dim techLevel As Integer, metaLevel As Integer, metaGroupId As Integer
            ' Only the first manufacturing product is examined; a manufacturing activity with no
            ' products is treated as Unused at the Else branch below.
            If mfg.Products.Count > 0 Then
                Dim bpProduct As Product = mfg.Products(0)
                If Not bpProduct.ProductProductType Is Nothing Then
                    ' Each attribute is matched by AttributeName. An attribute that appears more
                    ' than once is overwritten by the last occurrence, and one that is absent
                    ' leaves its variable at 0, which the Select below reads as "no value".
                    For Each pta In bpProduct.ProductProductType.Attributes
                        If pta.Attribute IsNot Nothing Then
                            If pta.Attribute.AttributeName = "techLevel" Then
                                ' Prefers ValueDbl and falls back to ValueInt only when ValueDbl
                                ' is exactly 0.0. Example: ValueDbl 2.0 gives techLevel 2;
                                ' ValueDbl 0 with ValueInt 1 gives 1. CInt rounds to the nearest
                                ' even integer on a tie, so 2.5 would become 2.
                                If pta.ValueDbl = 0.0 Then
                                    techLevel = pta.ValueInt
                                Else
                                    techLevel = CInt(pta.ValueDbl)
                                End If
                            ElseIf pta.Attribute.AttributeName = "metaLevel" Then
                                ' Across all four branches the outcome is ValueInt when ValueDbl
                                ' is 0 and ValueInt is non-zero, and CInt(ValueDbl) otherwise; the
                                ' metaGroupID block below follows the same rule.
                                If pta.ValueDbl = 0 AndAlso pta.ValueInt = 0 Then
                                    metaLevel = CInt(pta.ValueDbl)
                                ElseIf pta.ValueDbl = 0 AndAlso pta.ValueInt <> 0 Then
                                    metaLevel = pta.ValueInt
                                ElseIf pta.ValueDbl <> 0 AndAlso pta.ValueInt = 0 Then
                                    metaLevel = CInt(pta.ValueDbl)
                                Else
                                    metaLevel = CInt(pta.ValueDbl)
                                End If
                            ElseIf pta.Attribute.AttributeName = "metaGroupID" Then
                                If pta.ValueDbl = 0 AndAlso pta.ValueInt = 0 Then
                                    metaGroupId = CInt(pta.ValueDbl)
                                ElseIf pta.ValueDbl = 0 AndAlso pta.ValueInt <> 0 Then
                                    metaGroupId = pta.ValueInt
                                ElseIf pta.ValueDbl <> 0 AndAlso pta.ValueInt = 0 Then
                                    metaGroupId = CInt(pta.ValueDbl)
                                Else
                                    metaGroupId = CInt(pta.ValueDbl)
                                End If
                            End If
                        End If
                    Next
                End If

                ' Example: techLevel 1, metaGroupId 0, metaLevel 4 gives Faction; techLevel 1 with
                ' metaLevel 0 gives T1; techLevel 2 with metaGroupId 0 gives T2. A non-zero
                ' metaGroupId overrides the tech level for levels 0 to 2: 3 gives StoryLine, 4
                ' gives Faction, any other value gives Unknown.
                Select Case techLevel
                    Case 0
                        If metaGroupId = 0 Then
                            Return BlueprintTypes.T1
                        ElseIf metaGroupId = 3 Then
                            Return BlueprintTypes.StoryLine
                        ElseIf metaGroupId = 4 Then
                            Return BlueprintTypes.Faction
                        Else
                            Return BlueprintTypes.Unknown
                        End If
                    ' At tech level 1 any non-zero metaLevel is treated as Faction, but only after
                    ' the metaGroupId test has had its chance to decide.
                    Case 1
                        If metaGroupId <> 0 Then
                            If metaGroupId = 3 Then
                                Return BlueprintTypes.StoryLine
                            ElseIf metaGroupId = 4 Then
                                Return BlueprintTypes.Faction
                            Else
                                Return BlueprintTypes.Unknown
                            End If
                        End If
                        If metaLevel = 0 Then
                            Return BlueprintTypes.T1
                        End If
                        Return BlueprintTypes.Faction
                    ' Tech level 2 ignores metaLevel entirely; only metaGroupId can move the
                    ' result away from T2.
                    Case 2
                        If metaGroupId <> 0 Then
                            If metaGroupId = 3 Then
                                Return BlueprintTypes.StoryLine
                            ElseIf metaGroupId = 4 Then
                                Return BlueprintTypes.Faction
                            Else
                                Return BlueprintTypes.Unknown
                            End If
                        End If
                        Return BlueprintTypes.T2
                    ' Tech level 3 returns T3 without looking at metaGroupId or metaLevel; any
                    ' level outside 0 to 3 is Unknown.
                    Case 3
                        Return BlueprintTypes.T3
                    Case Else
                        Return BlueprintTypes.Unknown
                End Select
            Else
                ' Manufacturing exists but lists no products, so nothing can be classified and the
                ' blueprint is reported as Unused.
                Return BlueprintTypes.Unused
            End If

        End Function

        ''' <summary>
        ''' Case-insensitive exact-name lookup over all market groups, returning the first match in
        ''' the order DataCore.MarketGroups yields them. Several groups can share a name, so the
        ''' overload below is needed to choose between blueprint and non-blueprint groups.
        ''' </summary>
        Public Function TryFindMarketGroupByName(ByVal marketGroupName As String, ByRef marketGroup As MarketGroup) As Boolean
            If Me._dc._MarketGroupsTable.Count = 0 Then
                Throw New Exception("DataCore's MarketGroup table needs to be loaded.")
            End If

            If String.IsNullOrWhiteSpace(marketGroupName) Then
                Throw New ArgumentNullException("marketGroupName", "Parameter 'marketGroupName' cannot be empty or null.")
            End If

            ' No link state is required here, unlike the overload with searchBlueprints, because
            ' no Parent chain is walked.
            marketGroup = Me._dc.MarketGroups.FirstOrDefault(Function(z) z.Name.ToLowerInvariant = marketGroupName.ToLowerInvariant)
            Return marketGroup IsNot Nothing
        End Function

        ''' <summary>
        ''' Same name match, but it keeps only a group that is (searchBlueprints True) or is not
        ''' (False) the group with id 2 or one of its descendants. It calls the MarketGroup/Integer
        ''' overload, so the market-group table must also be linked, and it throws if id 2 is not in
        ''' the table.
        ''' </summary>
        Public Function TryFindMarketGroupByName(ByVal marketGroupName As String, ByRef marketGroup As MarketGroup, ByVal searchBlueprints As Boolean) As Boolean
            If Me._dc._MarketGroupsTable.Count = 0 Then
                Throw New Exception("DataCore's MarketGroup table needs to be loaded.")
            End If

            If String.IsNullOrWhiteSpace(marketGroupName) Then
                Throw New ArgumentNullException("marketGroupName", "Parameter 'marketGroupName' cannot be empty or null.")
            End If

            marketGroup = Nothing
            ' Iterates the dictionary directly, so when several groups pass both tests, the one
            ' reached first in dictionary order is returned.
            For Each kvp In Me._dc._MarketGroupsTable
                If kvp.Value.Name.ToLowerInvariant = marketGroupName.ToLowerInvariant Then
                    ' IsSameOrSubMarketGroup is evaluated separately in each branch, so a name
                    ' match costs up to two Parent-chain walks; a name match that fails its
                    ' branch's test is skipped and the scan continues.
                    If searchBlueprints AndAlso Me.IsSameOrSubMarketGroup(kvp.Value, 2) Then
                        'Blueprints market group.
                        marketGroup = kvp.Value
                        Exit For
                    ElseIf searchBlueprints = False AndAlso Not Me.IsSameOrSubMarketGroup(kvp.Value, 2) Then
                        'Other market groups.
                        marketGroup = kvp.Value
                        Exit For
                    End If
                End If
            Next
            Return marketGroup IsNot Nothing
        End Function

        ''' <summary>
        ''' Resolves both ids through TryFind, then does the Parent-chain test. Unknown ids throw
        ''' ArgumentException instead of returning False, so False always means both groups exist
        ''' and are unrelated.
        ''' </summary>
        Public Function IsSameOrSubMarketGroup(ByVal childOrEqual As Integer, ByVal parent As Integer) As Boolean
            If Me._dc._MarketGroupsTable.Count = 0 Then
                Throw New Exception("DataCore's MarketGroup table needs to be loaded.")
            End If

            Dim childOrEqualMG As MarketGroup = Nothing, parentMg As MarketGroup = Nothing
            ' TryFind's Object out-value is converted back into the MarketGroup variable on return
            ' because VB copies ByRef arguments back through a temporary.
            If Not Me.TryFind(DataTables.MarketGroups, childOrEqual, childOrEqualMG) Then
                Throw New ArgumentException("Parameter 'childOrEqual' is invalid.")
            End If
            If Not Me.TryFind(DataTables.MarketGroups, parent, parentMg) Then
                Throw New ArgumentException("Parameter 'parent' is invalid.")
            End If

            Return IsSameOrSubMarketGroup(childOrEqualMG, parentMg)
        End Function

        ''' <summary>
        ''' Name-based version of the test. Each name resolves to the first group with that name,
        ''' ignoring case, with no blueprint/non-blueprint choice, so duplicated names may resolve
        ''' to an unintended group.
        ''' </summary>
        Public Function IsSameOrSubMarketGroup(ByVal childOrEqual As String, ByVal parent As String) As Boolean
            If Me._dc._MarketGroupsTable.Count = 0 Then
                Throw New Exception("DataCore's MarketGroup table needs to be loaded.")
            End If

            Dim childOrEqualMG As MarketGroup = Nothing, parentMg As MarketGroup = Nothing
            ' TryFindMarketGroupByName throws for a blank name, so blank input raises
            ' ArgumentNullException before this ArgumentException can be reached.
            If Not Me.TryFindMarketGroupByName(childOrEqual, childOrEqualMG) Then
                Throw New ArgumentException("Parameter 'childOrEqual' is invalid.")
            End If
            If Not Me.TryFindMarketGroupByName(parent, parentMg) Then
                Throw New ArgumentException("Parameter 'parent' is invalid.")
            End If

            Return IsSameOrSubMarketGroup(childOrEqualMG, parentMg)
        End Function

        ''' <summary>
        ''' Core test that every other IsSameOrSubMarketGroup overload ends in: True when parent is
        ''' childOrEqual itself or any of its ancestors.
        ''' </summary>
        Public Function IsSameOrSubMarketGroup(ByVal childOrEqual As MarketGroup, ByVal parent As MarketGroup) As Boolean
            ' Parent references are only set once the market-group table has been linked, so
            ' without this check the walk below would stop at the first group and give wrong
            ' answers.
            If Not Me._dc.LinkedTables.HasFlag(DataTables.MarketGroups) Then
                Throw New Exception("The datacore's market group table needs to be linked first.")
            End If

            If childOrEqual Is Nothing Then
                Throw New ArgumentNullException("childOrEqual", $"The parameter {NameOf(childOrEqual)} cannot be nothing.")
            End If
            If parent Is Nothing Then
                Throw New ArgumentNullException("parent", $"The parameter {NameOf(parent)} cannot be nothing.")
            End If

            'Start with childOrEqual and goes through it's parents.
            Dim current As MarketGroup = childOrEqual
            ' Climbs one Parent at a time until the root, whose Parent is Nothing. Example: for a
            ' chain 10 → 5 → 2, testing child 10 against parent 2 compares 10, then 5, then 2 and
            ' returns True.
            Do Until current Is Nothing
                ' Groups are compared by MarketGroupId, not by reference, so equal ids in
                ' different instances still count as the same group.
                If current.MarketGroupId = parent.MarketGroupId Then Return True
                current = current.Parent
            Loop

            Return False
        End Function

        ''' <summary>
        ''' Variant with a typed child and a parent id. The link check is repeated here so that the
        ''' failure is reported before the id lookup.
        ''' </summary>
        Public Function IsSameOrSubMarketGroup(ByVal childOrEqual As MarketGroup, ByVal parent As Integer) As Boolean
            If Not Me._dc.LinkedTables.HasFlag(DataTables.MarketGroups) Then
                Throw New Exception("The datacore's market group table needs to be linked first.")
            End If

            Dim parentMg As MarketGroup = Nothing
            If Not TryFind(DataTables.MarketGroups, parent, parentMg) Then
                Throw New ArgumentException("Parameter 'parent' is invalid.")
            End If

            Return IsSameOrSubMarketGroup(childOrEqual, parentMg)
        End Function

        ''' <summary>
        ''' Resolves parent by name restricted to blueprint or non-blueprint groups through
        ''' searchBlueprints, then does the chain test. Because that lookup itself calls the
        ''' MarketGroup/Integer overload, group id 2 must exist for this to succeed.
        ''' </summary>
        Public Function IsSameOrSubMarketGroup(ByVal childOrEqual As MarketGroup, ByVal parent As String, ByVal searchBlueprints As Boolean) As Boolean
            If childOrEqual Is Nothing Then
                Throw New ArgumentException("The parameter 'childOrEqual' cannot be nothing.", "childOrEqual")
            End If

            If Not Me._dc.LinkedTables.HasFlag(DataTables.MarketGroups) Then
                Throw New Exception("The datacore's market group table needs to be linked first.")
            End If
            Dim parentMg As MarketGroup = Nothing
            ' A name that exists only on the other side of the blueprint split is reported as
            ' invalid here, even though the plain name lookup would find it.
            If Not TryFindMarketGroupByName(parent, parentMg, searchBlueprints) Then
                Throw New ArgumentException("Parameter 'parent' is invalid.")
            End If

            Return IsSameOrSubMarketGroup(childOrEqual, parentMg)
        End Function

        ''' <summary>
        ''' Tests whether a product's market group is the named group or one of its sub-groups, then
        ''' applies mgItemsFilter, which defaults to Blueprints. The checks on the product run
        ''' before the name is validated.
        ''' </summary>
        Public Function ProductTypeBelongsToMarketGroup(ByRef pType As ProductType, ByVal marketGroupName As String, Optional ByVal mgItemsFilter As MarketGroupItemsFilter = MarketGroupItemsFilter.Blueprints) As Boolean
            If pType.LinkState = LinkStates.NotLinked Then
                Throw New ArgumentException("Parameter pType needs to have atleast it's market group property linked.")
            End If

            ' Because this test returns before the name is checked, a product with no market group
            ' returns False even for a blank or unknown marketGroupName.
            If pType.MarketGroup Is Nothing Then
                Return False 'Items not assigned a market group aren't considered to belong to one..
            End If

            If String.IsNullOrWhiteSpace(marketGroupName) Then
                Throw New ArgumentException("Parameter 'marketGroupName' needs a value.")
            End If

            Dim mGroup As MarketGroup = Nothing
            ' Uses the plain name lookup, so with duplicated group names the first match is used
            ' whether it is a blueprint group or not.
            If Not TryFindMarketGroupByName(marketGroupName, mGroup) Then
                Throw New ArgumentException("Invalid market group name.")
            End If
            Return BelongsToMarketGroupOrSubGroup(mGroup, pType, mgItemsFilter)
        End Function

        ''' <summary>
        ''' Id-based variant with the same order of checks as the name overload.
        ''' </summary>
        Public Function ProductTypeBelongsToMarketGroup(ByRef pType As ProductType, ByVal marketGroupId As Integer, Optional ByVal mgItemsFilter As MarketGroupItemsFilter = MarketGroupItemsFilter.Blueprints) As Boolean
            If pType.LinkState = LinkStates.NotLinked Then
                Throw New ArgumentException("Parameter pType needs to have atleast it's market group property linked.")
            End If

            If pType.MarketGroup Is Nothing Then
                Return False 'Items not assigned a market group aren't considered to belong to one..
            End If

            ' Only 0 and -1 are rejected here; any other id not in the table is caught by the
            ' TryFind call below and also throws.
            If marketGroupId = 0 OrElse marketGroupId = -1 Then
                Throw New ArgumentException("Parameter 'marketGroupId' needs to have a value greater than 0.")
            End If
            Dim mGroup As MarketGroup = Nothing
            If Not TryFind(DataTables.MarketGroups, marketGroupId, mGroup) Then
                Throw New ArgumentException("Invalid market group Id.")
            End If
            Return BelongsToMarketGroupOrSubGroup(mGroup, pType, mgItemsFilter)
        End Function

        ''' <summary>
        ''' Resolves the product by id first, then follows the same order of checks as the other
        ''' overloads; an unknown product id throws rather than returning False.
        ''' </summary>
        Public Function ProductTypeBelongsToMarketGroup(ByVal pTypeId As Integer, ByVal marketGroupId As Integer, Optional ByVal mgItemsFilter As MarketGroupItemsFilter = MarketGroupItemsFilter.Blueprints) As Boolean
            If pTypeId = 0 OrElse pTypeId = -1 Then
                Throw New ArgumentException("Parameter 'pTypeId' needs to have a value greater than 0.")
            End If
            Dim pType As ProductType = Nothing
            ' An unloaded ProductTypes table also lands here, because TryFind returns False for an
            ' empty table.
            If Not Me.TryFind(DataTables.ProductTypes, pTypeId, pType) Then
                Throw New ArgumentException("Invalid product type Id.")
            End If

            ' LinkState is read from the resolved product, so this check depends on the lookup
            ' above succeeding.
            If pType.LinkState = LinkStates.NotLinked Then
                Throw New ArgumentException("Parameter pType needs to have atleast it's market group property linked.")
            End If

            If pType.MarketGroup Is Nothing Then
                Return False 'Items not assigned a market group aren't considered to belong to one..
            End If

            ' Checked after the product's market group test, so a product with no market group
            ' returns False even for an invalid marketGroupId.
            If marketGroupId = 0 OrElse marketGroupId = -1 Then
                Throw New ArgumentException("Parameter 'marketGroupId' needs to have a value greater than 0.")
            End If
            Dim mGroup As MarketGroup = Nothing
            If Not Me.TryFind(DataTables.MarketGroups, marketGroupId, mGroup) Then
                Throw New ArgumentException("Invalid market group Id.")
            End If

            Return BelongsToMarketGroupOrSubGroup(mGroup, pType, mgItemsFilter)
        End Function

        ''' <summary>
        ''' Overload used by both FindAndFilterProductsForMarketGroup versions for every product, so
        ''' its checks run once per product per group scanned.
        ''' </summary>
        Public Function ProductTypeBelongsToMarketGroup(ByRef pType As ProductType, ByVal mGroup As MarketGroup, Optional ByVal mgItemsFilter As MarketGroupItemsFilter = MarketGroupItemsFilter.Blueprints) As Boolean
            If pType.LinkState = LinkStates.NotLinked Then
                Throw New ArgumentException("Parameter pType needs to have atleast it's market group property linked.")
            End If

            If pType.MarketGroup Is Nothing Then
                Return False 'Items not assigned a market group aren't considered to belong to one..
            End If

            If mGroup Is Nothing Then
                Throw New ArgumentException("Parameter 'marketGroup' needs a value.")
            End If

            ' BelongsToMarketGroupOrSubGroup repeats the link check and the upward walk, starting
            ' from the product's own market group.
            Return BelongsToMarketGroupOrSubGroup(mGroup, pType, mgItemsFilter)
        End Function

        ''' <summary>
        ''' Returns every product type under the named group or its sub-groups that passes
        ''' mgItemsFilter, minus any whose name contains one of the productFilter strings.
        ''' </summary>
        Public Function FindProductsBelongingToMarketGroup(ByVal marketGroupName As String, Optional ByVal mgItemsFilter As MarketGroupItemsFilter = MarketGroupItemsFilter.Blueprints, Optional ByVal productFilter As String() = Nothing) As IEnumerable(Of ProductType)
            If Me._dc._MarketGroupsTable.Count = 0 Then
                Throw New Exception("DataCore's MarketGroup table needs to be loaded.")
            End If

            If Me._dc._ProductTypesTable.Count = 0 Then
                Throw New Exception("DataCore's ProductType table needs to be loaded.")
            End If
            Dim mGroup As MarketGroup = Nothing
            ' TryFindMarketGroupByName throws for a blank name, and an unknown name is turned into
            ' ArgumentException here, so the result is never an empty list because of a bad name.
            If Not Me.TryFindMarketGroupByName(marketGroupName, mGroup) Then
                Throw New ArgumentException("Parameter 'marketGroupName' is invalid.")
            End If

            ' Arguments are passed in the order mGroup, productFilter, mgItemsFilter to match the
            ' private method's signature, which differs from this method's own parameter order.
            Return FindAndFilterProductsForMarketGroup(mGroup, productFilter, mgItemsFilter)
        End Function

        Public Function FindProductsBelongingToMarketGroup(ByVal marketGroupId As Integer, Optional ByVal mgItemsFilter As MarketGroupItemsFilter = MarketGroupItemsFilter.Blueprints, Optional ByVal productFilter As String() = Nothing) As IEnumerable(Of ProductType)
            If Me._dc._MarketGroupsTable.Count = 0 Then
                Throw New Exception("DataCore's MarketGroup table needs to be loaded.")
            End If

            If Me._dc._ProductTypesTable.Count = 0 Then
                Throw New Exception("DataCore's ProductType table needs to be loaded.")
            End If
            Dim mGroup As MarketGroup = Nothing
            If Not Me.TryFind(DataTables.MarketGroups, marketGroupId, mGroup) Then
                Throw New ArgumentException("Parameter 'marketGroupId' is invalid.")
            End If

            Return FindAndFilterProductsForMarketGroup(mGroup, productFilter, mgItemsFilter)
        End Function

        ''' <summary>
        ''' Multi-group version: a product is included if it belongs to any listed group, and it is
        ''' listed once even if it belongs to several.
        ''' </summary>
        Public Function FindProductsBelongingToMarketGroup(ByVal marketGroupNames As String(), Optional ByVal mgItemsFilter As MarketGroupItemsFilter = MarketGroupItemsFilter.Blueprints, Optional ByVal productFilter As String() = Nothing) As IEnumerable(Of ProductType)
            If Me._dc._MarketGroupsTable.Count = 0 Then
                Throw New Exception("DataCore's MarketGroup table needs to be loaded.")
            End If

            If Me._dc._ProductTypesTable.Count = 0 Then
                Throw New Exception("DataCore's ProductType table needs to be loaded.")
            End If

            If marketGroupNames Is Nothing OrElse marketGroupNames.Length = 0 Then
                Throw New ArgumentException("Parameter 'marketGroupNames' needs to have a value.")
            End If

            Dim marketGroupList As New List(Of MarketGroup)
            Dim mGroup As MarketGroup = Nothing
            For Each mgName In marketGroupNames
                ' Unknown names are skipped silently, but a blank entry still throws from
                ' TryFindMarketGroupByName. mGroup is reused and overwritten on each success, and
                ' only successful lookups are added.
                If Me.TryFindMarketGroupByName(mgName, mGroup) Then marketGroupList.Add(mGroup)
            Next
            ' Throws only when every name failed, so a partly invalid list still returns results
            ' for the valid names.
            If marketGroupList.Count = 0 Then Throw New ArgumentException("Parameter 'marketGroupNames' contains no valid values.")

            Return FindAndFilterProductsForMarketGroup(marketGroupList.ToArray, productFilter, mgItemsFilter)
        End Function

        ''' <summary>
        ''' Id-array counterpart of the name-array overload, with the same skip-invalid and
        ''' throw-if-none-valid behaviour.
        ''' </summary>
        Public Function FindProductsBelongingToMarketGroup(ByVal marketGroupIds As Integer(), Optional ByVal mgItemsFilter As MarketGroupItemsFilter = MarketGroupItemsFilter.Blueprints, Optional ByVal productFilter As String() = Nothing) As IEnumerable(Of ProductType)
            If Me._dc._MarketGroupsTable.Count = 0 Then
                Throw New Exception("DataCore's MarketGroup table needs to be loaded.")
            End If

            If Me._dc._ProductTypesTable.Count = 0 Then
                Throw New Exception("DataCore's ProductType table needs to be loaded.")
            End If

            If marketGroupIds Is Nothing OrElse marketGroupIds.Length = 0 Then
                Throw New ArgumentException("Parameter 'marketGroupIds' needs to have a value.")
            End If

            Dim marketGroupList As New List(Of MarketGroup)
            Dim mGroup As MarketGroup = Nothing
            For Each mgID In marketGroupIds
                ' TryFind returns False for an unknown id without throwing, so unknown ids are
                ' simply dropped.
                If Me.TryFind(DataTables.MarketGroups, mgID, mGroup) Then marketGroupList.Add(mGroup)
            Next
            If marketGroupList.Count = 0 Then Throw New ArgumentException("Parameter 'marketGroupIds' contains no valid values.")

            Return FindAndFilterProductsForMarketGroup(marketGroupList.ToArray, productFilter, mgItemsFilter)
        End Function

        ''' <summary>
        ''' Walks from the product's market group up through its parents and, at the first group
        ''' whose id equals mGroup's, returns the result of mgItemsFilter. mGroup must not be
        ''' Nothing because its MarketGroupId is read on every step, and a product with no market
        ''' group gives False at once.
        ''' </summary>
        Public Function BelongsToMarketGroupOrSubGroup(ByRef mGroup As MarketGroup, ByVal pType As ProductType, Optional ByVal mgItemsFilter As MarketGroupItemsFilter = MarketGroupItemsFilter.Blueprints) As Boolean
            If Not Me._dc.LinkedTables.HasFlag(DataTables.MarketGroups) Then
                Throw New Exception("The datacore's market group table needs to be linked first.")
            End If

            ' The walk starts at the product's own group, so a product placed directly in mGroup
            ' counts as belonging to it.
            Dim current As MarketGroup = pType.MarketGroup
            Do Until current Is Nothing
                ' The filter is applied only after a match, so the product's name never affects
                ' the result for a group the product is not under.
                If current.MarketGroupId = mGroup.MarketGroupId Then
                    'We have a match, if filters want then check.

                    Select Case mgItemsFilter
                        Case MarketGroupItemsFilter.None 'Or True-less check.
                            Return True
                        Case MarketGroupItemsFilter.Blueprints
                            ' With the default Blueprints filter a product is accepted only when
                            ' its name contains "Blueprint"; Items accepts only names that do
                            ' not. The test is case-sensitive, so a lower-case "blueprint" is not
                            ' detected.
                            Return pType.Name.Contains("Blueprint")
                        Case MarketGroupItemsFilter.Items
                            Return Not pType.Name.Contains("Blueprint")
                        Case Else 'Also do nofilter in case user tries to do wrong enum value.
                            Return True
                    End Select

                End If
                current = current.Parent
            Loop
            Return False
        End Function

        ''' <summary>
        ''' Single-group scan over every product type: it keeps the products that
        ''' ProductTypeBelongsToMarketGroup accepts and then removes any whose name contains a
        ''' productFilter entry. The result is a new List in DataCore.ProductTypes order.
        ''' </summary>
        Private Function FindAndFilterProductsForMarketGroup(ByRef mGroup As MarketGroup, Optional ByVal productFilter() As String = Nothing, Optional ByVal mgItemsFilter As MarketGroupItemsFilter = MarketGroupItemsFilter.Blueprints) As IEnumerable(Of ProductType)
            'Loop through the product types, trace their parents all the way up, see if mg was one of them (when the itterator variable equals mg).
            Dim mgProducts As New List(Of ProductType)
            For Each product In Me._dc.ProductTypes
                If Me.ProductTypeBelongsToMarketGroup(product, mGroup, mgItemsFilter) Then
                    ' productFilter lists names to exclude, not to include. Matching is
                    ' case-sensitive with String.Contains, and blank entries are ignored, so a
                    ' filter of only blanks excludes nothing. Example: with filter {"Large"}, a
                    ' product named "Large Widget" is dropped and "Small Widget" is kept.
                    If Not productFilter Is Nothing Then
                        Dim matches As Boolean = False
                        For Each pFilter In productFilter
                            If Not String.IsNullOrWhiteSpace(pFilter) Then
                                ' One matching filter string is enough to exclude the product, so
                                ' the inner loop stops at the first hit.
                                If product.Name.Contains(pFilter) Then
                                    matches = True
                                    Exit For
                                End If
                            End If
                        Next
                        'If the product is filtered out then matches = true, if not then matches = false.
                        If Not matches Then mgProducts.Add(product) 'If a filter is used, and the item is not filtered out then add it.
                    Else
                        'No filters, just add it.
                        mgProducts.Add(product)
                    End If
                End If
            Next
            ' Returned as IEnumerable but already fully built, so later changes to the DataCore
            ' tables do not affect a result already returned.
            Return mgProducts
        End Function

        ''' <summary>
        ''' Multi-group scan: for each product, the groups are tried in order until one accepts it
        ''' and it passes the name filter. matches is reset for each group, so the filter is
        ''' re-evaluated per group, with the same outcome each time.
        ''' </summary>
        Private Function FindAndFilterProductsForMarketGroup(ByRef mGroups() As MarketGroup, Optional ByVal productFilter() As String = Nothing, Optional ByVal mgItemsFilter As MarketGroupItemsFilter = MarketGroupItemsFilter.Blueprints) As IEnumerable(Of ProductType)
            'Loop through the product types, trace their parents all the way up, see if mg was one of them (when the itterator variable equals mg).
            Dim mgProducts As New List(Of ProductType)
            For Each product In Me._dc.ProductTypes
                ' Nothing entries in mGroups are skipped, so a partly filled array is accepted.
                For Each mgroup In mGroups
                    If mgroup IsNot Nothing Then
                        Dim matches As Boolean = False
                        ' Each product-group pair repeats the full Parent-chain walk, so the cost
                        ' is products × groups × chain depth.
                        If Me.ProductTypeBelongsToMarketGroup(product, mgroup, mgItemsFilter) Then

                            If Not productFilter Is Nothing Then
                                For Each pFilter In productFilter
                                    If Not String.IsNullOrWhiteSpace(pFilter) Then
                                        If product.Name.Contains(pFilter) Then
                                            matches = True
                                            Exit For
                                        End If
                                    End If
                                Next
                            End If

                            ' The Exit For below leaves only the group loop, so a product is added
                            ' at most once even if it lies under several of the listed groups; a
                            ' product excluded by the name filter stays excluded for every group.
                            If Not matches Then
                                mgProducts.Add(product)
                                'item added, get out of the loop and look at the next product.
                                Exit For
                            End If
                        End If
                    End If
                Next
            Next
            ' Order follows DataCore.ProductTypes, not the order of the groups passed in.
            Return mgProducts
        End Function

#Region "Market Data"

#End Region

#Region "Map"

        ''' <summary>
        ''' Case-insensitive name lookup that also accepts the name with a trailing "*" typed by the
        ''' caller. Example: input "abc*" matches a system named "Abc", and input "abc" matches it
        ''' too.
        ''' </summary>
        Public Function TryFindSolarSystemByName(ByVal solarSystemName As String, ByRef system As SolarSystem) As Boolean
            If Me._dc._SolarSystemsTable.Count = 0 Then
                Throw New Exception("DataCore's SolarSystem table needs to be loaded.")
            End If

            If String.IsNullOrWhiteSpace(solarSystemName) Then
                Throw New ArgumentNullException("solarSystemName", "Parameter 'solarSystemName' cannot be empty or null.")
            End If

            ' The "*" variant is built from the stored name, so only a single trailing asterisk on
            ' the input is tolerated; a "*" anywhere else means no match.
            system = Me._dc.SolarSystems.FirstOrDefault(Function(z) z.Name.ToLowerInvariant = solarSystemName.ToLowerInvariant OrElse z.Name.ToLowerInvariant & "*" = solarSystemName.ToLowerInvariant)

            Return system IsNot Nothing
        End Function

        ''' <summary>
        ''' Returns Nothing rather than throwing when originSystem is Nothing; the work itself is
        ''' done by SolarSystem.SystemsInJumpRange.
        ''' </summary>
        Public Function SystemsInJumpRange(ByVal jumpRange As UInteger, ByVal originSystem As SolarSystem) As IReadOnlyDictionary(Of UInteger, IReadOnlyList(Of SolarSystem))
            If originSystem Is Nothing Then Return Nothing
            Return originSystem.SystemsInJumpRange(jumpRange)
        End Function

        ''' <summary>
        ''' Name-based entry that checks the table and the name and then calls the SolarSystem
        ''' overload above.
        ''' </summary>
        Public Function SystemsInJumpRange(ByVal jumpRange As UInteger, ByVal originSystemName As String) As IReadOnlyDictionary(Of UInteger, IReadOnlyList(Of SolarSystem))
            If Me._dc._SolarSystemsTable.Count = 0 Then
                Throw New Exception("DataCore's SolarSystems table needs to be loaded.")
            End If

            If String.IsNullOrWhiteSpace(originSystemName) Then
                Throw New ArgumentNullException("originSystemName", "Parameter 'originSystemName' cannot be empty or null.")
            End If

            ' Only an exact case-insensitive match is accepted here, not the trailing "*" form of
            ' TryFindSolarSystemByName. An unknown name leaves originSystem as Nothing, so the
            ' call below returns Nothing instead of throwing.
            Dim originSystem As SolarSystem = Me._dc.SolarSystems.FirstOrDefault(Function(z) z.Name.ToLowerInvariant = originSystemName.ToLowerInvariant)
            Return SystemsInJumpRange(jumpRange, originSystem)
        End Function

        ''' <summary>
        ''' List form of the jump-range query; like the dictionary form, it returns Nothing for a
        ''' Nothing origin and delegates to SolarSystem.
        ''' </summary>
        Public Function SystemsInJumpRangeList(ByVal jumpRange As UInteger, ByVal originSystem As SolarSystem) As IReadOnlyList(Of SolarSystem)
            If originSystem Is Nothing Then Return Nothing
            Return originSystem.SystemsInJumpRangeList(jumpRange)
        End Function

        ''' <summary>
        ''' Same validation and exact-name resolution as the dictionary overload, so an unknown name
        ''' again yields Nothing.
        ''' </summary>
        Public Function SystemsInJumpRangeList(ByVal jumpRange As UInteger, ByVal originSystemName As String) As IReadOnlyList(Of SolarSystem)
            If Me._dc._SolarSystemsTable.Count = 0 Then
                Throw New Exception("DataCore's SolarSystems table needs to be loaded.")
            End If

            If String.IsNullOrWhiteSpace(originSystemName) Then
                Throw New ArgumentNullException("originSystemName", "Parameter 'originSystemName' cannot be empty or null.")
            End If

            Dim originSystem As SolarSystem = Me._dc.SolarSystems.FirstOrDefault(Function(z) z.Name.ToLowerInvariant = originSystemName.ToLowerInvariant)
            Return SystemsInJumpRangeList(jumpRange, originSystem)
        End Function

        ''' <summary>
        ''' Scans every solar system and returns those whose SecurityStatus equals the given value;
        ''' the table must be loaded or this throws.
        ''' </summary>
        Public Function GetSystemsWithSecurityStatus(ByVal securityStatus As SecurityStatuses) As IReadOnlyList(Of SolarSystem)
            If Me._dc._SolarSystemsTable.Count = 0 Then
                Throw New Exception("DataCore's SolarSystems table needs to be loaded.")
            End If

            Dim result As New List(Of SolarSystem)
            For Each s In Me._dc.SolarSystems
                ' Exact enum equality, so the given value is matched as a whole and not treated as
                ' a set of flags.
                If s.SecurityStatus = securityStatus Then
                    result.Add(s)
                End If
            Next

            ' A new list is built on every call in DataCore.SolarSystems order; it is empty, not
            ' Nothing, when no system matches.
            Return result
        End Function

#End Region

#End Region
    End Class
End Namespace
