' Activity table entry built from a YAML mapping node. The constructor copies optional keys into
' Friend fields, the read-only properties expose them, and Link only marks the entry linked.
Imports Essence.Tables.Enums
Imports Essence.Core
Imports YamlDotNet.RepresentationModel

Namespace Tables.ResearchAndManufacturing
    Public Class Activity
        Implements IDataTableEntry

#Region "base"
        Private _iconLinked As Boolean

        ''' <summary>
        ''' With a single flag the result is either NotLinked or FullyLinked.
        ''' </summary>
        Public ReadOnly Property LinkState As LinkStates Implements IDataTableEntry.LinkState
            Get
                If Not _iconLinked Then
                    Return LinkStates.NotLinked
                ElseIf _iconLinked Then
                    Return LinkStates.FullyLinked
                Else
                    Return LinkStates.PartiallyLinked
                End If
            End Get
        End Property
        Public Sub Link(ByRef dataCore As DataCore) Implements IDataTableEntry.Link
            If Me.LinkState = LinkStates.FullyLinked Then Exit Sub

            ' Sets the flag without any lookup in dataCore, so this method never fills _Icon.
            _iconLinked = True
        End Sub
        Friend _Icon As Essence.Tables.System.Icon
#End Region

#Region "props"
        Public ReadOnly Property Icon As System.Icon
            Get
                Return _Icon
            End Get
        End Property

        Friend _ActivityId As Integer
        Friend _ActivityName As String
        Friend _IconNo As String
        Friend _Description As String
        Friend _Published As Boolean

        Public ReadOnly Property ActivityId As Integer
            Get
                Return _ActivityId
            End Get
        End Property
        Public ReadOnly Property ActivityName As String
            Get
                Return _ActivityName
            End Get
        End Property
        Public ReadOnly Property IconNo As String
            Get
                Return _IconNo
            End Get
        End Property
        Public ReadOnly Property Description As String
            Get
                Return _Description
            End Get
        End Property
        Public ReadOnly Property Published As Boolean
            Get
                Return _Published
            End Get
        End Property
#End Region

#Region "yaml init"
        Public Sub New()
        End Sub
        ''' <summary>
        ''' Every key is optional: a missing one leaves its field at the default of 0, Nothing or
        ''' False. Keys must match these exact names.
        ''' </summary>
        Public Sub New(node As YamlMappingNode)
            Dim v As New YamlScalarNode

            If node.Children.TryGetValue(New YamlScalarNode("activityID"), v) Then _ActivityId = CType(v, Integer)
            If node.Children.TryGetValue(New YamlScalarNode("activityName"), v) Then _ActivityName = v
            If node.Children.TryGetValue(New YamlScalarNode("description"), v) Then _Description = v
            If node.Children.TryGetValue(New YamlScalarNode("iconNo"), v) Then _IconNo = v
            If node.Children.TryGetValue(New YamlScalarNode("published"), v) Then _Published = CType(v, Boolean)
        End Sub
#End Region

#Region "to string"
        Public Overrides Function ToString() As String
            Return $"{Me.ActivityId}: {Me.ActivityName}"
        End Function
#End Region
    End Class
End Namespace
