Imports Essence.Tables
Imports Essence.Core.Enums
Imports Essence.Tables.Enums
Imports Essence.Tables.Inventory
Imports Essence.Tables.System
Imports YamlDotNet.RepresentationModel

Namespace Tables.Inventory
''' <summary>
''' <para>Class containing information of inventory groups</para>
''' </summary>
Public Class Group
    Implements IDataTableEntry

    Friend _Category As Category
    Friend _Icon As Icon
    ''' <summary>
    ''' <para>Whether the <see cref="_Icon"/> has been linked to given <see cref="_IconId"/></para>
    ''' </summary>
    Private _iconLinked As Boolean

    ''' <summary>
    ''' <para>Whether the <see cref="_Category"/> has been linked to given <see cref="_CategoryId"/></para>
    ''' </summary>
    Private _categoryLinked As Boolean

    Friend _GroupId As Integer
    Friend _CategoryId As Integer
    Friend _GroupName As String
    Friend _IconId As Integer
    Friend _UseBasePrice As Boolean
    Friend _Anchored As Boolean
    Friend _Anchorable As Boolean
    Friend _FittableNonSingleton As Boolean
    Friend _Published As Boolean

    ''' <summary>
    ''' <para>Checks the link state of this item</para>
    ''' </summary>
    Public ReadOnly Property LinkState As LinkStates Implements IDataTableEntry.LinkState
        Get
            If Not Me._iconLinked AndAlso Not Me._categoryLinked Then
                Return LinkStates.NotLinked
            ElseIf Me._iconLinked AndAlso Me._categoryLinked Then
                Return LinkStates.FullyLinked
            Else
                Return LinkStates.PartiallyLinked
            End If
        End Get
    End Property

    ''' <summary>
    ''' <para>Obtains the reference to the current <see cref="Category"/> with given <see cref="_CategoryId"/> or current <see cref="Icon"/> 
    ''' with given <see cref="_IconId"/></para>
    ''' </summary>
    ''' <param name="dataCore">The <see cref="Core.DataCore"/> to search in</param>
    Public Sub Link(ByRef dataCore As Core.DataCore) Implements IDataTableEntry.Link
        If Me.LinkState = LinkStates.FullyLinked Then Return

        If Me._CategoryId <> -1 AndAlso Not Me._categoryLinked Then
            If dataCore.Browser.TryFind(DataTables.Categories, Me._CategoryId, Me._Category) Then
                Me._categoryLinked = True
            End If
        Else
            Me._categoryLinked = True
        End If

        If Me._IconId <> -1 AndAlso Not Me._iconLinked Then
            If Not dataCore.Browser.TryFind(DataTables.Icons, Me._IconId, Me._Icon) Then Return
            Me._iconLinked = True
        Else
            Me._iconLinked = True
        End If
    End Sub

    ''' <summary>
    ''' <para>Returns reference to the <see cref="Category"/> of this <see cref="Group"/></para>
    ''' </summary>
    Public ReadOnly Property Category As Category
        Get
            Return Me._Category
        End Get
    End Property

    ''' <summary>
    ''' <para>Returns reference to the <see cref="Icon"/> of this <see cref="Group"/></para>
    ''' </summary>
    Public ReadOnly Property Icon As Icon
        Get
            Return Me._Icon
        End Get
    End Property

    ''' <summary>
    ''' <para>ID of this <see cref="Group"/></para>
    ''' </summary>
    Public ReadOnly Property GroupId As Integer
        Get
            Return Me._GroupId
        End Get
    End Property

    ''' <summary>
    ''' <para>ID of the <see cref="Category"/> of this <see cref="Group"/></para>
    ''' </summary>
    Public ReadOnly Property CategoryId As Integer
        Get
            Return Me._CategoryId
        End Get
    End Property

    ''' <summary>
    ''' <para>Name of this <see cref="Group"/></para>
    ''' </summary>
    Public ReadOnly Property Name As String
        Get
            Return Me._GroupName
        End Get
    End Property

    ''' <summary>
    ''' <para>ID of the <see cref="Icon"/> of this <see cref="Group"/></para>
    ''' </summary>
    Public ReadOnly Property IconId As Integer
        Get
            Return Me._IconId
        End Get
    End Property

    Public ReadOnly Property UseBasePrice As Boolean
        Get
            Return Me._UseBasePrice
        End Get
    End Property

    Public ReadOnly Property Anchored As Boolean
        Get
            Return Me._Anchored
        End Get
    End Property

    Public ReadOnly Property Anchorable As Boolean
        Get
            Return Me._Anchorable
        End Get
    End Property

    Public ReadOnly Property FittableNonSingleton As Boolean
        Get
            Return Me._FittableNonSingleton
        End Get
    End Property

    Public ReadOnly Property Published As Boolean
        Get
            Return Me._Published
        End Get
    End Property

    Public Sub New()

    End Sub

    Public Sub New(node As KeyValuePair(Of YamlNode, YamlNode))
        Dim scalar As New YamlScalarNode
        Me._GroupId = CInt(CType(node.Key, YamlScalarNode).Value)
        If CType(node.Value, YamlMappingNode).Children.TryGetValue(New YamlScalarNode("iconID"), scalar) Then Me._IconId = CInt(scalar) Else Me._IconId = -1
        If CType(node.Value, YamlMappingNode).Children.TryGetValue(New YamlScalarNode("categoryID"), scalar) Then Me._CategoryId = CInt(scalar)

        If CType(node.Value, YamlMappingNode).Children.TryGetValue(New YamlScalarNode("anchorable"), scalar) Then Me._Anchorable = CBool(scalar)
        If CType(node.Value, YamlMappingNode).Children.TryGetValue(New YamlScalarNode("anchored"), scalar) Then Me._Anchored = CBool(scalar)
        If CType(node.Value, YamlMappingNode).Children.TryGetValue(New YamlScalarNode("published"), scalar) Then Me._Published = CBool(scalar)
        If CType(node.Value, YamlMappingNode).Children.TryGetValue(New YamlScalarNode("fittableNonSingleton"), scalar) Then Me._FittableNonSingleton = CBool(scalar)
        If CType(node.Value, YamlMappingNode).Children.TryGetValue(New YamlScalarNode("useBasePrice"), scalar) Then Me._UseBasePrice = CBool(scalar)

        Dim mapping As New YamlMappingNode
        If CType(node.Value, YamlMappingNode).Children.TryGetValue(New YamlScalarNode("name"), mapping) Then
            For Each item In mapping.Children
                If CType(item.Key, YamlScalarNode).Value = "en" Then
                    Me._GroupName = CType(item.Value, YamlScalarNode).Value
                    Exit For
                End If
            Next
        End If
    End Sub

    Public Overrides Function ToString() As String
        Return $"{Me._GroupName}"
    End Function
End Class
End Namespace
