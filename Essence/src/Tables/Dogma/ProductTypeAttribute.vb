Imports Essence.Core
Imports Essence.Core.Enums
Imports Essence.Tables.Enums
Imports Essence.Tables.Inventory
Imports YamlDotNet.RepresentationModel

Namespace Tables.Dogma
    ''' <summary>
    ''' The value of one dogma attribute for one product type. Linking resolves the attribute and
    ''' adds this value to its product type's attributes.
    ''' </summary>
    Public Class ProductTypeAttribute
        Implements IDataTableEntry

#Region "Link"
        ''' <summary>
        ''' These two flags drive LinkState. One flag set and the other not set gives
        ''' PartiallyLinked.
        ''' </summary>
        Private _productTypeLinked As Boolean
        Private _attributeLinked As Boolean

        Public ReadOnly Property LinkState As LinkStates Implements IDataTableEntry.LinkState
            Get
                If Not _productTypeLinked AndAlso Not _attributeLinked Then
                    Return LinkStates.NotLinked
                ElseIf _productTypeLinked AndAlso _attributeLinked Then
                    Return LinkStates.FullyLinked
                Else
                    Return LinkStates.PartiallyLinked
                End If
            End Get
        End Property

        ''' <summary>
        ''' Each step is retried on a later call until it succeeds; an id of -1 means none.
        ''' </summary>
        Public Sub Link(ByRef dataCore As DataCore) Implements IDataTableEntry.Link
            If LinkState = LinkStates.FullyLinked Then Exit Sub

            ' The attribute step never stops Link early. A failed attribute lookup still lets the
            ' product type step below run.
            If _AttributeId <> -1 AndAlso Not _attributeLinked Then
                If dataCore.Browser.TryFind(DataTables.AttributeTypes, _AttributeId, _Attribute) Then _attributeLinked = True
            Else
                ' This branch runs both for an id of -1 and for an attribute that is already
                ' linked. Setting the flag again changes nothing.
                _attributeLinked = True
            End If

            Dim t As ProductType = Nothing
            If _TypeId <> -1 AndAlso Not _productTypeLinked Then
                ' If the type is not found, the flag stays False, so the next Link call tries
                ' again. AddProductTypeAttribute has not been called at that point.
                If Not dataCore.Browser.TryFind(DataTables.ProductTypes, _TypeId, t) Then Exit Sub
                ' The flag is set right after the add, and the check above skips this branch once
                ' it is set. For example, if a first call finds the type but not the attribute,
                ' this value is added and the state becomes PartiallyLinked. A second call then
                ' retries only the attribute and does not add this value twice.
                t.AddProductTypeAttribute(Me)
                _productTypeLinked = True
            Else
                _productTypeLinked = True
            End If
        End Sub
#End Region

#Region "Member Properties"
        Friend _Attribute As AttributeType
        Friend _TypeId As Integer = -1
        Friend _AttributeId As Integer = -1
        ''' <summary>
        ''' An entry carries valueInt, valueFloat or both. A key that is missing leaves its field at
        ''' 0.
        ''' </summary>
        Friend _ValueInt As Integer
        Friend _ValueDbl As Double

        Public ReadOnly Property TypeId As Integer
            Get
                Return _TypeId
            End Get
        End Property

        Public ReadOnly Property ValueInt As Integer
            Get
                Return _ValueInt
            End Get
        End Property

        Public ReadOnly Property ValueDbl As Double
            Get
                Return _ValueDbl
            End Get
        End Property

        Public ReadOnly Property Attribute As AttributeType
            Get
                Return _Attribute
            End Get
        End Property
#End Region

#Region "Constructors"
        Public Sub New()
        End Sub

        ''' <summary>
        ''' Reads one list item with the keys typeID, attributeID, valueInt and valueFloat.
        ''' </summary>
        Public Sub New(node As YamlMappingNode)
            Dim v As New YamlScalarNode
            If node.Children.TryGetValue(New YamlScalarNode("typeID"), v) Then _TypeId = CInt(CStr(v))
            If node.Children.TryGetValue(New YamlScalarNode("attributeID"), v) Then _AttributeId = CInt(CStr(v))
            If node.Children.TryGetValue(New YamlScalarNode("valueInt"), v) Then _ValueInt = CInt(CStr(v))
            ' Parsing with InvariantCulture keeps a dot as the decimal separator whatever the
            ' machine's culture is.
            If node.Children.TryGetValue(New YamlScalarNode("valueFloat"), v) Then _ValueDbl = Double.Parse(v.Value, Global.System.Globalization.CultureInfo.InvariantCulture)
        End Sub

        Public Overrides Function ToString() As String
            ' For example, typeID 34, attributeID 4 and valueFloat 2.5 with no valueInt give "34 -
            ' 4: 0 / 2.5".
            Return $"{_TypeId} - {_AttributeId}: {_ValueInt} / {_ValueDbl}"
        End Function
#End Region
    End Class
End Namespace
