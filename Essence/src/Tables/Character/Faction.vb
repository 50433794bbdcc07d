Imports Essence.Tables.Enums
Imports Essence.Core
Imports Essence.Core.Enums
Imports YamlDotNet.RepresentationModel

Namespace Tables.Character
    ''' <summary>
    ''' One faction record built from a YAML mapping. Related records are looked up later, in Link.
    ''' </summary>
    Public Class Faction
        Implements IDataTableEntry

#Region "Link"
        Private _solarSystemLinked As Boolean
        Private _corporationLinked As Boolean
        Private _militiaCorporationLinked As Boolean
        Private _iconLinked As Boolean

        ''' <summary>
        ''' States whether this instance has been linked
        ''' </summary>
        Public ReadOnly Property LinkState As LinkStates _
            Implements IDataTableEntry.LinkState
            Get
                ' NotLinked only when all four flags are false and FullyLinked only when all four
                ' are true. Any mix is PartiallyLinked.
                If _solarSystemLinked = False And
                    _corporationLinked = False And
                    _militiaCorporationLinked = False And
                    _iconLinked = False Then

                    Return LinkStates.NotLinked

                ElseIf _solarSystemLinked = True And
                        _corporationLinked = True And
                        _militiaCorporationLinked = True And
                        _iconLinked = True Then

                    Return LinkStates.FullyLinked
                Else
                    Return LinkStates.PartiallyLinked
                End If
            End Get
        End Property
        ''' <summary>
        ''' Only the icon is looked up in this method. VB names ignore case, so _iconId below is the
        ''' _IconId field.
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
        Friend _FactionId As Integer
        Friend _FactionName As String
        Friend _Description As String
        Friend _RaceIds As Integer
        Friend _SolarSystemId As Integer
        Friend _CorporationId As Integer
        Friend _SizeFactor As Integer
        Friend _StationCount As Integer
        Friend _StationSystemCount As Integer
        Friend _MilitiaCorporationId As Integer
        Friend _IconId As Integer

#End Region
#Region "Public Properties (Getters)"

        Public ReadOnly Property Icon As Tables.System.Icon
            Get
                Return _Icon
            End Get
        End Property
        Public ReadOnly Property FactionId As Integer
            Get
                Return _FactionId
            End Get
        End Property

        Public ReadOnly Property Name As String
            Get
                Return _FactionName
            End Get
        End Property

        Public ReadOnly Property Description As String
            Get
                Return _Description
            End Get
        End Property
        Public ReadOnly Property RaceIds As Integer
            Get
                Return _RaceIds
            End Get
        End Property
        Public ReadOnly Property SolarSystemId As Integer
            Get
                Return _SolarSystemId
            End Get
        End Property
        Public ReadOnly Property CorporationId As Integer
            Get
                Return _CorporationId
            End Get
        End Property
        Public ReadOnly Property SizeFactor As Integer
            Get
                Return _SizeFactor
            End Get
        End Property
        Public ReadOnly Property StationCount As Integer
            Get
                Return _StationCount
            End Get
        End Property
        Public ReadOnly Property StationSystemCount As Integer
            Get
                Return _StationSystemCount
            End Get
        End Property
        Public ReadOnly Property MilitiaCorporationId As Integer
            Get
                Return _MilitiaCorporationId
            End Get
        End Property
        Public ReadOnly Property IconId As Integer
            Get
                Return _IconId
            End Get
        End Property

#End Region
#Region "Constructors"
        Sub New()
        End Sub
        ''' <summary>
        ''' Every key is optional, and a missing key leaves its field at the type default. An absent
        ''' iconID sets _IconId to -1, so Link does no icon lookup.
        ''' </summary>
        Sub New(node As YamlMappingNode)

            Dim v As New YamlScalarNode

            With node.Children
                If .TryGetValue(New YamlScalarNode("corporationID"), v) Then
                    ' CInt throws when the scalar text is not an integer or does not fit in an
                    ' Integer. The same applies to every numeric key below.
                    _CorporationId = CInt(CStr(v))
                End If
                If .TryGetValue(New YamlScalarNode("description"), v) Then
                    ' Takes the scalar's text as the description.
                    _Description = v
                End If
                If .TryGetValue(New YamlScalarNode("factionID"), v) Then
                    _FactionId = CInt(CStr(v))
                End If
                If .TryGetValue(New YamlScalarNode("factionName"), v) Then
                    _FactionName = v
                End If
                If .TryGetValue(New YamlScalarNode("iconID"), v) Then
                    _IconId = CInt(CStr(v))
                Else
                    _IconId = -1
                End If
                If .TryGetValue(New YamlScalarNode("militiaCorporationID"), v) Then
                    _MilitiaCorporationId = CInt(CStr(v))
                End If
                If .TryGetValue(New YamlScalarNode("raceIDs"), v) Then
                    ' raceIDs is read as one integer, not a list.
                    _RaceIds = CInt(CStr(v))
                End If
                If .TryGetValue(New YamlScalarNode("sizeFactor"), v) Then
                    _SizeFactor = CInt(CStr(v))
                End If
                If .TryGetValue(New YamlScalarNode("solarSystemID"), v) Then
                    _SolarSystemId = CInt(CStr(v))
                End If
                'Stations...
                If .TryGetValue(New YamlScalarNode("stationCount"), v) Then
                    _StationCount = CInt(CStr(v))
                End If
                If .TryGetValue(New YamlScalarNode("stationSystemCount"), v) Then
                    _StationSystemCount = CInt(CStr(v))
                End If

            End With

        End Sub
#End Region
#Region "Methods"
        Overrides Function ToString() As String
            Return $"{_FactionName}"
        End Function
#End Region
    End Class
End Namespace
