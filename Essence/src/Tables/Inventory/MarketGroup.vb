Imports Essence.Core.Enums
Imports YamlDotNet.RepresentationModel
Imports Essence.Tables.System
Imports Essence.Tables.Inventory
Imports Essence.Tables.Enums

Namespace Tables.Inventory
''' <summary>
''' <para>Class containing information of inventory market groups</para>
''' </summary>
Public Class MarketGroup
    Implements IDataTableEntry

    ''' <summary>
    ''' <para>Whether the <see cref="_Parent"/> has been linked to given <see cref="_ParentGroupId"/></para>
    ''' </summary>
    Friend _ParentMarketGroupLinked As Boolean

    ''' <summary>
    ''' <para>Whether the <see cref="_Icon"/> has been linked to given <see cref="_IconId"/></para>
    ''' </summary>
    Private _iconLinked As Boolean

    Friend _Parent As MarketGroup
    Friend _Icon As Icon
    Friend _MarketGroupId As Integer
    Friend _ParentGroupId As Integer
    Friend _MarketGroupName As String
    Friend _Description As String
    Friend _IconId As Integer
    Friend _HasTypes As Boolean

    ''' <summary>
    ''' <para>Checks the link state of this item</para>
    ''' </summary>
    Public ReadOnly Property LinkState As LinkStates Implements IDataTableEntry.LinkState
        Get
            If Not Me._ParentMarketGroupLinked AndAlso Not Me._iconLinked Then
                Return LinkStates.NotLinked
            ElseIf Me._ParentMarketGroupLinked AndAlso Me._iconLinked Then
                Return LinkStates.FullyLinked
            Else
                Return LinkStates.PartiallyLinked
            End If
        End Get
    End Property

    ''' <summary>
    ''' <para>Obtains the reference to the current <see cref="Parent"/> with given <see cref="_ParentGroupId"/> or current <see cref="Icon"/> 
    ''' with given <see cref="_IconId"/></para>
    ''' </summary>
    ''' <param name="dataCore">The <see cref="Core.DataCore"/> to search in</param>
    Public Sub Link(ByRef dataCore As Core.DataCore) Implements IDataTableEntry.Link
        If Me.LinkState = LinkStates.FullyLinked Then Return

        If Me._ParentGroupId <> -1 AndAlso Not Me._ParentMarketGroupLinked Then
            If dataCore.Browser.TryFind(DataTables.MarketGroups, Me._ParentGroupId, Me._Parent) Then
                Me._ParentMarketGroupLinked = True
            End If
        Else
            Me._ParentMarketGroupLinked = True
        End If

        If Me._IconId <> -1 AndAlso Not Me._iconLinked Then
            If Not dataCore.Browser.TryFind(DataTables.Icons, Me._IconId, Me._Icon) Then Return
            Me._iconLinked = True
        Else
            Me._iconLinked = True
        End If
    End Sub

    ''' <summary>
    ''' <para>Returns reference to the <see cref="Parent"/> of this <see cref="MarketGroup"/></para>
    ''' </summary>
    Public ReadOnly Property Parent As MarketGroup
        Get
            Return Me._Parent
        End Get
    End Property

    ''' <summary>
    ''' <para>Returns reference to the <see cref="Icon"/> of this <see cref="MarketGroup"/></para>
    ''' </summary>
    Public ReadOnly Property Icon As Icon
        Get
            Return Me._Icon
        End Get
    End Property

    ''' <summary>
    ''' <para>ID of this <see cref="MarketGroup"/></para>
    ''' </summary>
    Public ReadOnly Property MarketGroupId As Integer
        Get
            Return Me._MarketGroupId
        End Get
    End Property

    ''' <summary>
    ''' <para>ID of the <see cref="Parent"/> of this <see cref="MarketGroup"/></para>
    ''' </summary>
    Public ReadOnly Property ParentGroupId As Integer
        Get
            Return Me._ParentGroupId
        End Get
    End Property

    ''' <summary>
    ''' <para>Name of this <see cref="MarketGroup"/></para>
    ''' </summary>
    Public ReadOnly Property Name As String
        Get
            Return Me._MarketGroupName
        End Get
    End Property

    ''' <summary>
    ''' <para>Description of this <see cref="MarketGroup"/></para>
    ''' </summary>
    Public ReadOnly Property Description As String
        Get
            Return Me._Description
        End Get
    End Property

    ''' <summary>
    ''' <para>ID of the <see cref="Icon"/> of this <see cref="MarketGroup"/></para>
    ''' </summary>
    Public ReadOnly Property IconId As Integer
        Get
            Return Me._IconId
        End Get
    End Property

    Public ReadOnly Property HasTypes As Boolean
        Get
            Return Me._HasTypes
        End Get
    End Property

    Public Sub New()

    End Sub

    Public Sub New(node As YamlMappingNode)
        Dim scalar As New YamlScalarNode
        If node.Children.TryGetValue(New YamlScalarNode("marketGroupID"), scalar) Then Me._MarketGroupId = CInt(scalar)
        If node.Children.TryGetValue(New YamlScalarNode("parentGroupID"), scalar) Then Me._ParentGroupId = CInt(scalar) Else Me._ParentGroupId = -1
        If node.Children.TryGetValue(New YamlScalarNode("marketGroupName"), scalar) Then Me._MarketGroupName = CStr(scalar)
        If node.Children.TryGetValue(New YamlScalarNode("description"), scalar) Then Me._Description = CStr(scalar)
        If node.Children.TryGetValue(New YamlScalarNode("iconID"), scalar) Then Me._IconId = CInt(scalar) Else Me._IconId = -1
        If node.Children.TryGetValue(New YamlScalarNode("hasTypes"), scalar) Then Me._HasTypes = CBool(scalar)
    End Sub

    Public Overrides Function ToString() As String
        Return $"{Me._MarketGroupName}"
    End Function
End Class
End Namespace
