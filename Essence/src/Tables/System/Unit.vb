Imports Essence.Core
Imports Essence.Tables.Enums
Imports YamlDotNet.RepresentationModel

Namespace Tables.System
    ''' <summary>
    ''' A unit of measure of attribute values, read from eveUnits.yaml.
    ''' </summary>
    Public Class Unit
        Implements IDataTableEntry

#Region "Link"
        ''' <summary>
        ''' A unit refers to nothing else, so it is always fully linked.
        ''' </summary>
        Public ReadOnly Property LinkState As LinkStates Implements IDataTableEntry.LinkState
            Get
                Return LinkStates.FullyLinked
            End Get
        End Property

        Public Sub Link(ByRef dataCore As DataCore) Implements IDataTableEntry.Link
        End Sub
#End Region

#Region "Member Properties"
        Friend _UnitId As Integer = -1
        Friend _UnitName As String
        Friend _DisplayName As String
        Friend _Description As String

        Public ReadOnly Property UnitId As Integer
            Get
                Return _UnitId
            End Get
        End Property
#End Region

#Region "Constructors"
        Public Sub New()
        End Sub

        ''' <summary>
        ''' Reads one list item of eveUnits.yaml; missing keys keep their defaults.
        ''' </summary>
        Public Sub New(node As YamlMappingNode)
            Dim v As New YamlScalarNode
            If node.Children.TryGetValue(New YamlScalarNode("unitID"), v) Then _UnitId = CInt(CStr(v))
            If node.Children.TryGetValue(New YamlScalarNode("unitName"), v) Then _UnitName = CStr(v)
            If node.Children.TryGetValue(New YamlScalarNode("displayName"), v) Then _DisplayName = CStr(v)
            If node.Children.TryGetValue(New YamlScalarNode("description"), v) Then _Description = CStr(v)
        End Sub

        Public Overrides Function ToString() As String
            Return $"{_UnitName}"
        End Function
#End Region
    End Class
End Namespace
