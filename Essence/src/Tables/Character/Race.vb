Imports Essence.Tables.Enums
Imports Essence.Core
Imports Essence.Core.Enums
Imports YamlDotNet.RepresentationModel

Namespace Tables.Character
    ''' <summary>
    ''' One race record built from a YAML mapping. The icon is its only link.
    ''' </summary>
    Public Class Race
        Implements IDataTableEntry

#Region "Link"
        Private _iconLinked As Boolean

        ''' <summary>
        ''' States whether this instance has been linked
        ''' </summary>
        Public ReadOnly Property LinkState As LinkStates _
            Implements IDataTableEntry.LinkState
            Get
                ' With a single flag the state is either NotLinked or FullyLinked.
                If _iconLinked = False Then

                    Return LinkStates.NotLinked

                ElseIf _iconLinked = True Then

                    Return LinkStates.FullyLinked
                Else
                    Return LinkStates.PartiallyLinked
                End If
            End Get
        End Property
        ''' <summary>
        ''' Returns early once fully linked, so repeated calls skip the lookup. VB names ignore
        ''' case, so _iconId below is the _IconId field.
        ''' </summary>
        Public Sub Link(ByRef dataCore As DataCore) _
            Implements IDataTableEntry.Link

            'It is assumed that the control that calls this sub
            'will do so only if it is needed.
            'Therefore, this sub will just do its job
            'and not check if it's needed.

            If LinkState = LinkStates.FullyLinked Then Return

            'Member
            'Is a field within this instance
            'Prefixed with an underscore
            'Has a postfix "linked" that matches with the type that is linked
            'Test member if it is set to a valid id, if true.
            'Test member link state, if false
            'Attempt to link it

            '_iconLinked
            If Not _iconId = -1 Then
                '_iconId = The id to find
                '_Icon = The object that will be set with the found object
                If Not _iconLinked Then
                    ' If the icon is not found, the flag stays false and the next call tries
                    ' again.
                    If Not dataCore.Browser.TryFind(DataTables.Icons, _iconId, _Icon) Then Exit Sub
                    _iconLinked = True
                End If
            Else
                ' An id of -1 means no icon, so the flag is set without a lookup.
                _iconLinked = True
            End If

        End Sub


#End Region
#Region "Member Properties"
        Friend _Icon As System.Icon
        Friend _RaceId As Integer
        Friend _RaceName As String
        Friend _Description As String
        Friend _IconId As Integer
        Friend _ShortDescription As String

#End Region
#Region "Public Properties (Getters)"

        Public ReadOnly Property Icon As Tables.System.Icon
            Get
                Return _Icon
            End Get
        End Property
        Public ReadOnly Property RaceId As Integer
            Get
                Return _RaceId
            End Get
        End Property

        Public ReadOnly Property Name As String
            Get
                Return _RaceName
            End Get
        End Property

        Public ReadOnly Property Description As String
            Get
                Return _Description
            End Get
        End Property
        Public ReadOnly Property IconId As Integer
            Get
                Return _IconId
            End Get
        End Property
        Public ReadOnly Property ShortDescription As String
            Get
                Return _ShortDescription
            End Get
        End Property

#End Region
#Region "Constructors"
        Sub New()
        End Sub
        ''' <summary>
        ''' Every key is optional, and a missing key leaves its field at the type default, except
        ''' iconID, whose absence leaves _IconId at -1 so that Link does not look up an icon.
        ''' </summary>
        Sub New(node As YamlMappingNode)

            Dim v As New YamlScalarNode
            _IconId = -1

            With node.Children
                If .TryGetValue(New YamlScalarNode("description"), v) Then
                    _Description = v
                End If
                If .TryGetValue(New YamlScalarNode("iconID"), v) Then
                    ' CInt throws when the scalar text is not an integer or does not fit in an
                    ' Integer.
                    _IconId = CInt(CStr(v))
                End If
                If .TryGetValue(New YamlScalarNode("raceID"), v) Then
                    _RaceId = CInt(CStr(v))
                End If
                If .TryGetValue(New YamlScalarNode("raceName"), v) Then
                    _RaceName = v
                End If
                If .TryGetValue(New YamlScalarNode("shortDescription"), v) Then
                    _ShortDescription = v
                End If

            End With

        End Sub
#End Region
#Region "Methods"
        Overrides Function ToString() As String
            Return $"{_RaceName}"
        End Function
#End Region
    End Class
End Namespace
