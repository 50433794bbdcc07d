' Models a structure or station located in a solar system, and StructureInfosList wraps a list of
' them for serialization. Identity depends on StructureId whenever either ID is nonzero. When both
' IDs are zero, comparison and equality fall back to the name fields, because such entries have no
' usable ID. StructureName strips the prefix before the first " - " in Name. Clone produces an
' independent copy, including a new Position vector.
Namespace ESI.Universe
<Serializable()>
Public Class StructureInfosList
    Public Property StructureInfos As New List(Of StructureInfo)
End Class

<Serializable()>
Public Class StructureInfo
    Implements IComparable(Of StructureInfo), ICloneable, IEquatable(Of StructureInfo)

    Public Property StructureId As Long

    Public Property Name As String

    Public ReadOnly Property StructureName As String
        Get
            ' Null, empty or whitespace names give an empty string rather than Nothing.
            If String.IsNullOrWhiteSpace(Name) Then Return String.Empty

            Dim IndexOfDash As Integer
            ' Only the first " - " counts, so later separators stay in the result. For example,
            ' "Alpha - Beta Hub" has its dash at index 5, and Substring(8) gives "Beta Hub".
            If Name.Contains(" - ") Then
                IndexOfDash = Name.IndexOf(" - ", StringComparison.InvariantCultureIgnoreCase)
                Return Name.Substring(IndexOfDash + 3)
            End If

            Return Name
        End Get
    End Property

    Public Property SolarSystemId As Long

    Public Property TypeId As Long

    Public Property Position As New Vector3

    Public Property SolarSystemName As String

    Public Property TypeName As String

    Public Property IsPublic As Boolean

    ''' <summary>
    ''' Using Structure ID to compare because same NPC station multiple will have same name to different SS-IDs
    ''' </summary>
    ''' <param name="other"></param>
    ''' <returns></returns>
    Public Function CompareTo(other As StructureInfo) As Integer Implements IComparable(Of StructureInfo).CompareTo
        ' This branch needs both IDs to be zero. If only one is zero, the ID comparison below
        ' applies, so zero-ID entries sort before positive IDs.
        If StructureId = 0 AndAlso other.StructureId = 0 Then
            If Name = other.Name AndAlso SolarSystemName = other.SolarSystemName AndAlso TypeName = other.TypeName Then Return 0

            ' The ordering uses only Name, ignoring case. Two entries with the same name but
            ' different solar systems therefore still compare as 0.
            Return String.Compare(Name, other.Name, StringComparison.InvariantCultureIgnoreCase)
        End If

        Return StructureId.CompareTo(other.StructureId)
    End Function

    Public Overloads Function Equals(other As StructureInfo) As Boolean Implements IEquatable(Of StructureInfo).Equals
        Dim nameEquals As Boolean
        Dim ssNameEquals As Boolean
        Dim typeNameEquals As Boolean

        If other Is Nothing Then Return False

        ' With both IDs zero, each text field matches when both sides are blank or the values are
        ' equal, so Nothing and "" count as the same. IsPublic must also match.
        If StructureId = 0 AndAlso other.StructureId = 0 Then
            If (String.IsNullOrWhiteSpace(Name) AndAlso String.IsNullOrWhiteSpace(other.Name)) OrElse
               Name = other.Name Then
                nameEquals = True
            End If

            If (String.IsNullOrWhiteSpace(SolarSystemName) AndAlso String.IsNullOrWhiteSpace(other.SolarSystemName)) OrElse
               SolarSystemName = other.SolarSystemName Then
                ssNameEquals = True
            End If

            If (String.IsNullOrWhiteSpace(TypeName) AndAlso String.IsNullOrWhiteSpace(other.TypeName)) OrElse
               TypeName = other.TypeName Then
                typeNameEquals = True
            End If

            Return nameEquals AndAlso ssNameEquals AndAlso typeNameEquals AndAlso
                   IsPublic = other.IsPublic
        End If

        ' A zero ID against a nonzero ID is never equal, even if the names match.
        Return StructureId = other.StructureId
    End Function

    Public Overrides Function ToString() As String
        ' The output uses the numeric system ID and the full Name, not StructureName.
        Return String.Format("{0} - {1}", SolarSystemId, Name)
    End Function


    Public Function Clone() As Object Implements ICloneable.Clone
        ' Position is rebuilt from X, Y and Z, so changing the clone's vector leaves the original
        ' unchanged.
        Return New StructureInfo With {.StructureId = Me.StructureId,
                                       .Name = Me.Name,
                                       .SolarSystemId = Me.SolarSystemId,
                                       .TypeId = Me.TypeId,
                                       .Position = New Vector3 With {.X = Me.Position.X,
                                                                     .Y = Me.Position.Y,
                                                                     .Z = Me.Position.Z},
                                       .SolarSystemName = Me.SolarSystemName,
                                       .TypeName = Me.TypeName,
                                       .IsPublic = Me.IsPublic
                                       }
    End Function
End Class
End Namespace
