Imports Essence.Core
Imports Essence.Core.Enums
Imports Essence.Tables.Inventory
Imports Essence.Tables.Enums
Imports YamlDotNet.RepresentationModel

Namespace Tables.Inventory
''' <summary>
''' <para>Class containing information of materials for inventory product types</para>
''' </summary>
Public Class ProductTypeMaterial
    Implements IDataTableEntry, IComparable(Of ProductTypeMaterial)

    ''' <summary>
    ''' <para>Whether the <see cref="ProductType"/> of this <see cref="ProductTypeMaterial"/> has been linked to given <see cref="_TypeId"/></para>
    ''' </summary>
    Private _productTypeLinked As Boolean

    ''' <summary>
    ''' <para>Whether the <see cref="Material"/> of this <see cref="ProductTypeMaterial"/> has been linked to given <see cref="_MaterialTypeId"/></para>
    ''' </summary>
    Private _productTypeMaterialLinked As Boolean

    Friend _Material As ProductType
    Friend _TypeId As Integer
    Friend _MaterialTypeId As Integer
    Friend _Quantity As Integer

    Public Function CompareTo(other As ProductTypeMaterial) As Integer Implements IComparable(Of ProductTypeMaterial).CompareTo
        If Me._TypeId < other._TypeId Then
            Return -1
        ElseIf Me._TypeId > other._TypeId Then
            Return 1
        Else
            If Me._Material IsNot Nothing AndAlso other._Material IsNot Nothing Then
                If Me._Material.Name < other._Material.Name Then
                    Return -1
                ElseIf Me._Material.Name > other._Material.Name Then
                    Return 1
                Else
                    Return 0
                End If
            Else
                If Me._MaterialTypeId < other._MaterialTypeId Then
                    Return -1
                ElseIf Me._MaterialTypeId > other._MaterialTypeId Then
                    Return 1
                Else
                    Return 0
                End If
            End If
        End If
    End Function

    ''' <summary>
    ''' <para>Checks the link state of this item</para>
    ''' </summary>
    Public ReadOnly Property LinkState As LinkStates Implements IDataTableEntry.LinkState
        Get
            If Not Me._productTypeLinked AndAlso Not Me._productTypeMaterialLinked Then
                Return LinkStates.NotLinked
            ElseIf Me._productTypeLinked AndAlso Me._productTypeMaterialLinked Then
                Return LinkStates.FullyLinked
            Else
                Return LinkStates.PartiallyLinked
            End If
        End Get
    End Property

    ''' <summary>
    ''' <para>Obtains the reference to the current <see cref="Material"/> and <see cref="ProductType"/> with given <see cref="_MaterialTypeId"/> 
    ''' and <see cref="_TypeId"/></para>
    ''' </summary>
    ''' <param name="dataCore">The <see cref="DataCore"/> to search in</param>
    Public Sub Link(ByRef dataCore As DataCore) Implements IDataTableEntry.Link
        If Me.LinkState = LinkStates.FullyLinked Then Return

        If Me._MaterialTypeId <> -1 AndAlso Not Me._productTypeMaterialLinked Then
            If dataCore.Browser.TryFind(DataTables.ProductTypes, Me._MaterialTypeId, Me._Material) Then
                Me._productTypeMaterialLinked = True
            End If
        Else
            Me._productTypeMaterialLinked = True
        End If

        Dim t As ProductType = Nothing
        If Me._TypeId <> -1 AndAlso Not Me._productTypeLinked Then
            If Not dataCore.Browser.TryFind(DataTables.ProductTypes, Me.TypeId, t) Then Return
            Call t.AddProductTypeMaterial(Me)
            Me._productTypeLinked = True
        Else
            Me._productTypeLinked = True
        End If
    End Sub

    ''' <summary>
    ''' <para>Returns reference to the <see cref="Material"/> of this <see cref="ProductTypeMaterial"/></para>
    ''' </summary>
    Public ReadOnly Property Material As ProductType
        Get
            Return Me._Material
        End Get
    End Property

    ''' <summary>
    ''' <para>ID of the <see cref="ProductType"/> of this <see cref="ProductTypeMaterial"/></para>
    ''' </summary>
    Public ReadOnly Property TypeId As Integer
        Get
            Return Me._TypeId
        End Get
    End Property

    ''' <summary>
    ''' <para>ID of the <see cref="Material"/> of this <see cref="ProductTypeMaterial"/></para>
    ''' </summary>
    Public ReadOnly Property MaterialTypeId As Integer
        Get
            Return Me._MaterialTypeId
        End Get
    End Property

    ''' <summary>
    ''' <para>Quantity of this <see cref="ProductTypeMaterial"/></para>
    ''' </summary>
    Public ReadOnly Property Quantity As Integer
        Get
            Return Me._Quantity
        End Get
    End Property

    Public Sub New()

    End Sub

    Public Sub New(node As YamlMappingNode)
        Dim scalar As New YamlScalarNode
        If node.Children.TryGetValue(New YamlScalarNode("materialTypeID"), scalar) Then Me._MaterialTypeId = CInt(scalar)
        If node.Children.TryGetValue(New YamlScalarNode("quantity"), scalar) Then Me._Quantity = CInt(scalar)
        If node.Children.TryGetValue(New YamlScalarNode("typeID"), scalar) Then Me._TypeId = CInt(scalar)
    End Sub

    Public Overrides Function ToString() As String
        If Me._Material Is Nothing Then
            Return $"{Me._TypeId} - {Me._MaterialTypeId}: {Me._Quantity}"
        Else
            Return $"{Me._TypeId} - {Me._Material.Name}: {Me._Quantity}"
        End If
    End Function

    Public Function ToStringCsv() As String
        Return $"{Me._TypeId}${Me._MaterialTypeId}${Me._Quantity}"
    End Function
End Class
End Namespace
