Imports Essence.Core
Imports Essence.Core.Enums
Imports Essence.Tables.Enums
Imports Essence.Tables.System
Imports YamlDotNet.RepresentationModel

Namespace Tables.Dogma
    ''' <summary>
    ''' A dogma attribute (for example "techLevel"), read from dgmAttributeTypes.yaml. Its unit is
    ''' resolved later, in Link.
    ''' </summary>
    Public Class AttributeType
        Implements IDataTableEntry

#Region "Link"
        ''' <summary>
        ''' The unit is the only reference an attribute has. LinkState therefore returns only
        ''' NotLinked or FullyLinked, never PartiallyLinked.
        ''' </summary>
        Private _unitLinked As Boolean

        Public ReadOnly Property LinkState As LinkStates Implements IDataTableEntry.LinkState
            Get
                If _unitLinked Then Return LinkStates.FullyLinked
                Return LinkStates.NotLinked
            End Get
        End Property

        ''' <summary>
        ''' A unit id of -1 means no unit; a unit that is not found is looked up again on the next
        ''' call.
        ''' </summary>
        Public Sub Link(ByRef dataCore As DataCore) Implements IDataTableEntry.Link
            ' Once the unit is resolved, later calls do no lookups.
            If LinkState = LinkStates.FullyLinked Then Exit Sub

            ' _UnitId starts at -1, so an attribute read without a unitID key is marked linked
            ' without any lookup. For example, with unitID 115 and no unit 115 in the Units table,
            ' the flag stays False and the next Link call searches again.
            If _UnitId <> -1 Then
                ' TryFind writes the found unit straight into _Unit through its ByRef argument.
                If dataCore.Browser.TryFind(DataTables.Units, _UnitId, _Unit) Then _unitLinked = True
            Else
                _unitLinked = True
            End If
        End Sub
#End Region

#Region "Member Properties"
        Friend _Unit As Unit
        Friend _AttributeId As Integer = -1
        Friend _AttributeName As String
        Friend _Description As String
        Friend _IconId As Integer = -1
        Friend _DefaultValue As Double
        Friend _Published As Boolean
        Friend _DisplayName As String
        Friend _UnitId As Integer = -1
        Friend _IsStackable As Boolean
        Friend _IsHighGood As Boolean
        ''' <summary>
        ''' This field has no initializer, so a missing categoryID leaves it at 0. The named
        ''' AttributeCategory values start at 1.
        ''' </summary>
        Friend _CategoryId As Enums.AttributeCategory

        Public ReadOnly Property AttributeName As String
            Get
                Return _AttributeName
            End Get
        End Property
#End Region

#Region "Constructors"
        Public Sub New()
        End Sub

        ''' <summary>
        ''' Reads one list item of dgmAttributeTypes.yaml; missing keys keep their defaults.
        ''' </summary>
        Public Sub New(node As YamlMappingNode)
            ' The same node is reused for every key. Each successful TryGetValue replaces it, so
            ' its initial empty value is never read.
            Dim v As New YamlScalarNode
            With node.Children
                ' CStr takes the scalar's text and CInt converts that text. A non-numeric
                ' attributeID throws here and stops the read of this entry.
                If .TryGetValue(New YamlScalarNode("attributeID"), v) Then _AttributeId = CInt(CStr(v))
                If .TryGetValue(New YamlScalarNode("attributeName"), v) Then _AttributeName = CStr(v)
                If .TryGetValue(New YamlScalarNode("description"), v) Then _Description = CStr(v)
                If .TryGetValue(New YamlScalarNode("iconID"), v) Then _IconId = CInt(CStr(v))
                ' InvariantCulture makes a value like "0.5" parse the same way on machines whose
                ' culture uses a comma as the decimal separator.
                If .TryGetValue(New YamlScalarNode("defaultValue"), v) Then _DefaultValue = Double.Parse(v.Value, Global.System.Globalization.CultureInfo.InvariantCulture)
                ' CBool accepts "true" or "false" in any letter case, or a number, where zero
                ' means False.
                If .TryGetValue(New YamlScalarNode("published"), v) Then _Published = CBool(CStr(v))
                If .TryGetValue(New YamlScalarNode("displayName"), v) Then _DisplayName = CStr(v)
                If .TryGetValue(New YamlScalarNode("unitID"), v) Then _UnitId = CInt(CStr(v))
                If .TryGetValue(New YamlScalarNode("stackable"), v) Then _IsStackable = CBool(CStr(v))
                If .TryGetValue(New YamlScalarNode("highIsGood"), v) Then _IsHighGood = CBool(CStr(v))
                If .TryGetValue(New YamlScalarNode("categoryID"), v) Then _CategoryId = CType(CInt(CStr(v)), Enums.AttributeCategory)
            End With
        End Sub

        Public Overrides Function ToString() As String
            ' Interpolation turns a missing name (Nothing) into an empty string, so ToString never
            ' returns Nothing.
            Return $"{_AttributeName}"
        End Function
#End Region
    End Class
End Namespace
