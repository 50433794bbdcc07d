' Holds one inventory category read from a YAML entry keyed by its numeric id, with its English
' name, published flag and icon id. The constructor only parses. The Icon record is resolved later
' by Link through the DataCore browser, and LinkState tells whether that has happened yet.
Imports YamlDotNet.RepresentationModel
Imports Essence.Core
Imports Essence.Core.Enums
Imports Essence.Tables.System

Namespace Tables.Inventory
    Public Class Category
        Implements IDataTableEntry
#Region "Private member variables"
        ''' <summary>
        ''' Set by Link, either when the icon is found or when there is no icon id to look up.
        ''' </summary>
        Private _iconLinked As Boolean
        Friend _Icon As Icon
        Friend _CategoryId As Integer
        Friend _CategoryName As String
        Friend _IconId As Integer
        Friend _Published As Boolean
#End Region
#Region "Link"
        Public ReadOnly Property LinkState As Enums.LinkStates Implements IDataTableEntry.LinkState
            Get
                If Not _iconLinked Then Return Enums.LinkStates.NotLinked
                If _iconLinked Then Return Enums.LinkStates.FullyLinked
                Return Enums.LinkStates.PartiallyLinked
            End Get
        End Property

        ''' <summary>
        ''' Does nothing once the entry is fully linked. If the icon lookup fails, it returns with
        ''' LinkState still NotLinked, so a later call tries the lookup again.
        ''' </summary>
        Public Sub Link(ByRef dataCore As DataCore) Implements IDataTableEntry.Link
            If LinkState = Enums.LinkStates.FullyLinked Then Exit Sub
            If _IconId <> -1 AndAlso Not _iconLinked Then
                If Not dataCore.Browser.TryFind(DataTables.Icons, _IconId, _Icon) Then Exit Sub
                _iconLinked = True
            Else
                _iconLinked = True
            End If

        End Sub

#End Region
#Region "Properties"
        Public ReadOnly Property Icon As Icon
            Get
                Return _Icon
            End Get
        End Property

        Public ReadOnly Property CategoryId As Integer
            Get
                Return _CategoryId
            End Get
        End Property

        Public ReadOnly Property Name As String
            Get
                Return _CategoryName
            End Get
        End Property

        Public ReadOnly Property IconId As Integer
            Get
                Return _IconId
            End Get
        End Property

        Public ReadOnly Property Published As Boolean
            Get
                Return _Published
            End Get
        End Property
#End Region
#Region "Constructors"
        Public Sub New()

        End Sub

        ''' <summary>
        ''' The key must be the numeric category id, because CInt throws on anything else. Without
        ''' an "iconID" key the icon id is -1, so Link does no lookup.
        ''' </summary>
        Public Sub New(node As KeyValuePair(Of YamlNode, YamlNode))
            Dim scalar As New YamlScalarNode
            _CategoryId = CInt(CType(node.Key, YamlScalarNode).Value)
            If CType(node.Value, YamlMappingNode).Children.TryGetValue(New YamlScalarNode("iconID"), scalar) Then _IconId = CInt(scalar) Else _IconId = -1
            If CType(node.Value, YamlMappingNode).Children.TryGetValue(New YamlScalarNode("published"), scalar) Then _Published = CBool(scalar)
            Dim mapping As New YamlMappingNode
            ' "name" is a mapping of language codes to strings; only the first "en" entry is used,
            ' and without one the name stays Nothing.
            If CType(node.Value, YamlMappingNode).Children.TryGetValue(New YamlScalarNode("name"), mapping) Then
                For Each child In mapping.Children
                    If CType(child.Key, YamlScalarNode).Value = "en" Then
                        _CategoryName = CType(child.Value, YamlScalarNode).Value
                        Exit For
                    End If
                Next
            End If
        End Sub

        ''' <summary>
        ''' A missing name turns into an empty string here rather than Nothing.
        ''' </summary>
        Public Overrides Function ToString() As String
            Return $"{_CategoryName}"
        End Function
#End Region
    End Class
End Namespace
