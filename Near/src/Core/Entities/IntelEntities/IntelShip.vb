Imports Talmedor.Util

Namespace Core.Entities.IntelEntities
''' <summary>
''' Ships order by Name, descending; type and market-group values are read-only and set only by the
''' four-argument constructor.
''' </summary>
Public Class IntelShip
    Inherits NotifyPropertyChangedExtObject
    Implements IComparable(Of IntelShip)

    Private ReadOnly _typeId As Long

    Private ReadOnly _marketGroupId As Long

    Private ReadOnly _marketGroupName As String

    Public ReadOnly Property TypeId As Long
        Get
            Return _typeId
        End Get
    End Property

    Public ReadOnly Property MarketGroupId As Long
        Get
            Return _marketGroupId
        End Get
    End Property

    Public ReadOnly Property MarketGroupName As String
        Get
            Return _marketGroupName
        End Get
    End Property

    Public Property Name As String

    ''' <summary>
    ''' No constructor sets Count, so it starts at 0.
    ''' </summary>
    Public Property Count As Long

    Public Property FromDataSource As Boolean

    ''' <summary>
    ''' Ships sort by Name in descending order, the reverse of IntelSolarSystem.
    ''' </summary>
    Public Function CompareTo(other As IntelShip) As Integer Implements IComparable(Of IntelShip).CompareTo
        ' Uses VB string operators, so the order follows Option Compare; other must not be
        ' Nothing, or reading other.Name throws NullReferenceException.
        If Name = other.Name Then
            Return 0
        Else
            ' A greater name returns -1 so it sorts first: "Raven" against "Apoc" gives -1,
            ' placing Raven before Apoc.
            If Name > other.Name Then
                Return -1
            Else
                If Name < other.Name Then
                    Return 1
                Else
                    Throw New NotSupportedException
                End If
            End If
        End If
    End Function

    ''' <summary>
    ''' Leaves Name as Nothing, every number at 0 and FromDataSource False.
    ''' </summary>
    Public Sub New()

    End Sub

    ''' <summary>
    ''' Entries built from looked-up type data are marked FromDataSource. The name-only constructor
    ''' leaves the ids at 0 and this flag False.
    ''' </summary>
    Public Sub New(shipName As String, typeId As Long, mgId As Long, mgName As String)
        Name = shipName
        _typeId = typeId
        _marketGroupId = mgId
        _marketGroupName = mgName
        FromDataSource = True
    End Sub

    Public Sub New(shipName As String)
        Name = shipName
    End Sub

    Public Overrides Function ToString() As String
        ' _Name is the backing field of the Name auto-property, so this returns the same value as
        ' Name.
        Return _Name
    End Function

End Class

End Namespace
