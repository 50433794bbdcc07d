' Describes a solar system named in intel by its name, security status and region. It is
' serializable and cloneable, and ordering and display use the name alone.
Imports Essence.Tables.Enums
Imports Talmedor.Util

Namespace Core.Entities.IntelEntities
<Serializable()>
Public Class IntelSolarSystem
    Inherits NotifyPropertyChangedExtObject
    Implements IComparable(Of IntelSolarSystem)
    Implements ICloneable

    ''' <summary>
    ''' Compares names with VB string operators, so Option Compare decides between binary and text
    ''' comparison.
    ''' </summary>
    Public Function CompareTo(other As IntelSolarSystem) As Integer Implements IComparable(Of IntelSolarSystem).CompareTo
        If Name = other.Name Then
            Return 0
        Else
            If Name > other.Name Then
                Return 1
            Else
                If Name < other.Name Then
                    Return -1
                Else
                    Throw New NotSupportedException
                End If
            End If
        End If
    End Function

    ''' <summary>
    ''' Copies Name, SecurityStatus and RegionName into a new instance.
    ''' </summary>
    Public Function Clone() As Object Implements ICloneable.Clone
        Return New IntelSolarSystem(Name, SecurityStatus, RegionName)
    End Function

    Public Property Name As String

    Public ReadOnly Property ShortName As String
        Get
            ' A hyphenated name gives its first three characters ("ABC-DEF" gives "ABC"), so such
            ' names need at least three characters. Otherwise the text before the first space is
            ' returned ("Foo Bar" gives "Foo").
            If Name.Contains("-") Then
                Return Name.Substring(0, 3)
            Else
                If Name.Contains(" ") Then
                    Return Name.Split(" "c)(0)
                Else
                    Return Name
                End If
            End If
        End Get
    End Property

    Public Property SecurityStatus As SecurityStatuses

	''' <summary>
	''' 	Die Region in welcher sich das System befindet
	''' </summary>
    Public Property RegionName As String

    ''' <summary>
    ''' Leaves Name as Nothing, so ShortName throws until Name is set.
    ''' </summary>
    Public Sub New()

    End Sub

    Public Sub New(systemName As String, secStat As SecurityStatuses, region As String)
        Name = systemName
        SecurityStatus = secStat
        RegionName = region
    End Sub

    Public Overrides Function ToString() As String
        ' Returns the backing field of the Name auto-property, the same value as Name.
        Return _Name
    End Function

End Class
End Namespace
